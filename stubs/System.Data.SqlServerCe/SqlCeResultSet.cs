// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// an updatable result set over one table and the record it inserts. Changes to the current row
// are kept until Update writes them; Insert and Delete write at once. Rows are found again by
// SQLite's rowid; identity columns are numbered on insert unless IDENTITY_INSERT is on.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;

namespace System.Data.SqlServerCe
{
    /// <summary>
    /// Unlike SQL Server Compact's result set, this one has no data-binding view (no ResultSetView
    /// or IListSource) and no way to read backwards or jump to a row.
    /// </summary>
    public sealed class SqlCeResultSet : SqlCeDataReader
    {
        private readonly Dictionary<int, object> _changes = new Dictionary<int, object>();

        internal SqlCeResultSet(ResultSetOptions options)
        {
            Options = options;
        }

        public ResultSetOptions Options { get; private set; }

        public bool Updatable
        {
            get { return (Options & ResultSetOptions.Updatable) != 0; }
        }

        /// <summary>
        /// This only reports the option; the stub moves just with ReadFirst, Read and Seek, without
        /// the ReadPrevious, ReadLast, ReadAbsolute and ReadRelative of SQL Server Compact.
        /// </summary>
        public bool Scrollable
        {
            get { return (Options & ResultSetOptions.Scrollable) != 0; }
        }

        public override bool Read()
        {
            _changes.Clear();
            return base.Read();
        }

        public bool ReadFirst()
        {
            Position = -1;
            return Read();
        }

        protected internal override object ValueAt(int ordinal)
        {
            object value;
            return _changes.TryGetValue(ordinal, out value) ? value : base.ValueAt(ordinal);
        }

        public SqlCeUpdatableRecord CreateRecord()
        {
            return new SqlCeUpdatableRecord(Names, Types);
        }

        public void SetValue(int ordinal, object value)
        {
            // Only a missing table is checked, not the Updatable option, so a result set opened
            // without that option can still be changed, inserted into and deleted from here,
            // whereas SQL Server Compact refuses changes to a result set that is not updatable.
            if (Table == null)
            {
                throw new InvalidOperationException("The result set is not updatable.");
            }
            if (Current == null)
            {
                throw new SqlCeException("No current row.", SqlCeException.NoCurrentRow);
            }
            _changes[ordinal] = value == null ? DBNull.Value : SqlCeTable.ToClr(value, Types[ordinal]);
        }

        public void SetBoolean(int ordinal, bool value) { SetValue(ordinal, value); }
        public void SetByte(int ordinal, byte value) { SetValue(ordinal, value); }
        public void SetChar(int ordinal, char value) { SetValue(ordinal, value.ToString()); }
        public void SetDateTime(int ordinal, DateTime value) { SetValue(ordinal, value); }
        public void SetDecimal(int ordinal, decimal value) { SetValue(ordinal, value); }
        public void SetDouble(int ordinal, double value) { SetValue(ordinal, value); }
        public void SetFloat(int ordinal, float value) { SetValue(ordinal, value); }
        public void SetGuid(int ordinal, Guid value) { SetValue(ordinal, value); }
        public void SetInt16(int ordinal, short value) { SetValue(ordinal, value); }
        public void SetInt32(int ordinal, int value) { SetValue(ordinal, value); }
        public void SetInt64(int ordinal, long value) { SetValue(ordinal, value); }
        public void SetString(int ordinal, string value) { SetValue(ordinal, value); }

        public void SetBytes(int ordinal, long dataIndex, byte[] buffer, int bufferIndex, int length)
        {
            var old = ValueAt(ordinal) as byte[];
            SetValue(ordinal, SqlCeUpdatableRecord.Splice(old, dataIndex, buffer, bufferIndex, length));
        }

        public void SetChars(int ordinal, long dataIndex, char[] buffer, int bufferIndex, int length)
        {
            var old = ValueAt(ordinal) as string;
            SetValue(ordinal, SqlCeUpdatableRecord.Splice(old, dataIndex, buffer, bufferIndex, length));
        }

        public void SetDefault(int ordinal)
        {
            SetValue(ordinal, DefaultValue(Table.Columns[ordinal]));
        }

        public int SetValues(params object[] values)
        {
            var count = Math.Min(values.Length, Names.Length);
            for (int i = 0; i < count; i++)
            {
                SetValue(i, values[i]);
            }
            return count;
        }

        /// <summary>
        /// Writes the changes made to the current row.
        /// </summary>
        public void Update()
        {
            if (Current == null || _changes.Count == 0)
            {
                return;
            }
            var ordinals = _changes.Keys.Where(o => !Table.Columns[o].IsIdentity).ToList();
            if (ordinals.Count > 0)
            {
                Run("UPDATE " + SqlCeTable.Quote(Table.Name) + " SET " + string.Join(", ", ordinals.Select(o => SqlCeTable.Quote(Names[o]) + " = ?")) + " WHERE rowid = ?",
                    ordinals.Select(o => _changes[o]).Concat(new[] { Current[Names.Length] }));
            }
            foreach (var change in _changes)
            {
                Current[change.Key] = change.Value;
            }
            _changes.Clear();
        }

        public void Delete()
        {
            if (Current == null)
            {
                throw new SqlCeException("No current row.", SqlCeException.NoCurrentRow);
            }
            Run("DELETE FROM " + SqlCeTable.Quote(Table.Name) + " WHERE rowid = ?", new[] { Current[Names.Length] });
            if (Rows != null && Position >= 0 && Position < Rows.Count && Rows[Position] == Current)
            {
                Rows.RemoveAt(Position);
                Position--;
            }
            Current = null;
            _changes.Clear();
        }

        public void Insert(SqlCeUpdatableRecord record)
        {
            Insert(record, DbInsertOptions.KeepCurrentPosition);
        }

        public void Insert(SqlCeUpdatableRecord record, DbInsertOptions options)
        {
            if (Table == null)
            {
                throw new InvalidOperationException("The result set is not updatable.");
            }
            var columns = new List<string>();
            var values = new List<object>();
            for (int i = 0; i < Names.Length; i++)
            {
                var column = Table.Columns[i];
                if (column.IsIdentity)
                {
                    columns.Add(column.Name);
                    values.Add(record.IsSet(i) && !record.IsSetAsDefault(i) && Connection.IsIdentityInsertOn(Table.Name) ? record.GetValue(i) : NextIdentity(column));
                }
                else if (record.IsSet(i) && !record.IsSetAsDefault(i))
                {
                    columns.Add(column.Name);
                    values.Add(record.GetValue(i));
                }
            }
            var sql = columns.Count == 0
                ? "INSERT INTO " + SqlCeTable.Quote(Table.Name) + " DEFAULT VALUES"
                : "INSERT INTO " + SqlCeTable.Quote(Table.Name) + " (" + string.Join(", ", columns.Select(SqlCeTable.Quote)) + ") VALUES " + SqlCeCommand.Placeholders(columns.Count);
            Run(sql, values);
            if (options == DbInsertOptions.PositionOnInsertedRow)
            {
                _changes.Clear();
                Current = LoadRow(Connection.Inner.LastInsertRowId);
            }
        }

        private object[] LoadRow(long rowId)
        {
            using (var command = Connection.Inner.CreateCommand())
            {
                command.CommandText = SelectColumns + " FROM " + SqlCeTable.Quote(Table.Name) + " WHERE rowid = ?";
                command.Parameters.Add(new SQLiteParameter { Value = rowId });
                using (var reader = command.ExecuteReader())
                {
                    return reader.Read() ? ReadTableRow(reader) : null;
                }
            }
        }

        private object NextIdentity(SqlCeColumn column)
        {
            using (var command = Connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT MAX(" + SqlCeTable.Quote(column.Name) + ") FROM " + SqlCeTable.Quote(Table.Name);
                var max = command.ExecuteScalar();
                var next = max == null || max is DBNull ? column.IdentitySeed : Convert.ToInt64(max) + 1;
                return SqlCeTable.ToClr(next, column.Type);
            }
        }

        private object DefaultValue(SqlCeColumn column)
        {
            if (column.DefaultValue == null)
            {
                return DBNull.Value;
            }
            using (var command = Connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT " + column.DefaultValue;
                return SqlCeTable.ToClr(command.ExecuteScalar(), column.Type);
            }
        }

        private void Run(string sql, IEnumerable<object> values)
        {
            try
            {
                using (var command = Connection.Inner.CreateCommand())
                {
                    command.CommandText = sql;
                    foreach (var value in values)
                    {
                        command.Parameters.Add(new SQLiteParameter { Value = SqlCeTable.ToStorage(value) });
                    }
                    command.ExecuteNonQuery();
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }
    }

    public sealed class SqlCeUpdatableRecord : IDataRecord
    {
        private readonly string[] _names;
        private readonly Type[] _types;
        private readonly object[] _values;
        private readonly bool[] _set;
        private readonly bool[] _default;

        internal SqlCeUpdatableRecord(string[] names, Type[] types)
        {
            _names = names;
            _types = types;
            _values = Enumerable.Repeat((object)DBNull.Value, names.Length).ToArray();
            _set = new bool[names.Length];
            _default = new bool[names.Length];
        }

        public bool Updatable
        {
            get { return true; }
        }

        internal bool IsSet(int ordinal)
        {
            return _set[ordinal];
        }

        public bool IsSetAsDefault(int ordinal)
        {
            return _default[ordinal];
        }

        public object this[int ordinal]
        {
            get { return GetValue(ordinal); }
            set { SetValue(ordinal, value); }
        }

        public object this[string name]
        {
            get { return GetValue(GetOrdinal(name)); }
            set { SetValue(GetOrdinal(name), value); }
        }

        public int FieldCount
        {
            get { return _names.Length; }
        }

        public void SetValue(int ordinal, object value)
        {
            if (ordinal < 0 || ordinal >= _names.Length)
            {
                throw new IndexOutOfRangeException("The ordinal is out of range: " + ordinal);
            }
            _values[ordinal] = value == null ? DBNull.Value : SqlCeTable.ToClr(value, _types[ordinal]);
            _set[ordinal] = true;
            _default[ordinal] = false;
        }

        public void SetDefault(int ordinal)
        {
            _values[ordinal] = DBNull.Value;
            _set[ordinal] = true;
            _default[ordinal] = true;
        }

        public void SetBoolean(int ordinal, bool value) { SetValue(ordinal, value); }
        public void SetByte(int ordinal, byte value) { SetValue(ordinal, value); }
        public void SetChar(int ordinal, char value) { SetValue(ordinal, value.ToString()); }
        public void SetDateTime(int ordinal, DateTime value) { SetValue(ordinal, value); }
        public void SetDecimal(int ordinal, decimal value) { SetValue(ordinal, value); }
        public void SetDouble(int ordinal, double value) { SetValue(ordinal, value); }
        public void SetFloat(int ordinal, float value) { SetValue(ordinal, value); }
        public void SetGuid(int ordinal, Guid value) { SetValue(ordinal, value); }
        public void SetInt16(int ordinal, short value) { SetValue(ordinal, value); }
        public void SetInt32(int ordinal, int value) { SetValue(ordinal, value); }
        public void SetInt64(int ordinal, long value) { SetValue(ordinal, value); }
        public void SetString(int ordinal, string value) { SetValue(ordinal, value); }

        public void SetBytes(int ordinal, long dataIndex, byte[] buffer, int bufferIndex, int length)
        {
            SetValue(ordinal, Splice(_values[ordinal] as byte[], dataIndex, buffer, bufferIndex, length));
        }

        public void SetChars(int ordinal, long dataIndex, char[] buffer, int bufferIndex, int length)
        {
            SetValue(ordinal, Splice(_values[ordinal] as string, dataIndex, buffer, bufferIndex, length));
        }

        public int SetValues(params object[] values)
        {
            var count = Math.Min(values.Length, _names.Length);
            for (int i = 0; i < count; i++)
            {
                SetValue(i, values[i]);
            }
            return count;
        }

        internal static byte[] Splice(byte[] old, long dataIndex, byte[] buffer, int bufferIndex, int length)
        {
            var data = new byte[Math.Max(old == null ? 0 : old.Length, dataIndex + length)];
            if (old != null)
            {
                Array.Copy(old, data, old.Length);
            }
            Array.Copy(buffer, bufferIndex, data, dataIndex, length);
            return data;
        }

        internal static string Splice(string old, long dataIndex, char[] buffer, int bufferIndex, int length)
        {
            var data = (old ?? string.Empty).PadRight((int)dataIndex).ToCharArray().ToList();
            for (int i = 0; i < length; i++)
            {
                if (dataIndex + i < data.Count) data[(int)dataIndex + i] = buffer[bufferIndex + i];
                else data.Add(buffer[bufferIndex + i]);
            }
            return new string(data.ToArray());
        }

        public string GetName(int i) { return _names[i]; }
        /// <summary>
        /// This gives the CLR type's name, such as Int32, where SQL Server Compact gives the
        /// provider's type name, such as int.
        /// </summary>
        public string GetDataTypeName(int i) { return GetFieldType(i).Name; }
        public Type GetFieldType(int i) { return _types[i] ?? typeof(object); }
        public object GetValue(int i) { return _values[i]; }

        public int GetValues(object[] values)
        {
            var count = Math.Min(values.Length, _values.Length);
            Array.Copy(_values, values, count);
            return count;
        }

        public int GetOrdinal(string name)
        {
            for (int i = 0; i < _names.Length; i++)
            {
                if (string.Equals(_names[i], name, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            throw new IndexOutOfRangeException(name);
        }

        public bool GetBoolean(int i) { return (bool)SqlCeTable.ToClr(_values[i], typeof(bool)); }
        public byte GetByte(int i) { return (byte)SqlCeTable.ToClr(_values[i], typeof(byte)); }
        public char GetChar(int i) { return Convert.ToString(_values[i], CultureInfo.InvariantCulture)[0]; }
        public Guid GetGuid(int i) { return (Guid)SqlCeTable.ToClr(_values[i], typeof(Guid)); }
        public short GetInt16(int i) { return (short)SqlCeTable.ToClr(_values[i], typeof(short)); }
        public int GetInt32(int i) { return (int)SqlCeTable.ToClr(_values[i], typeof(int)); }
        public long GetInt64(int i) { return (long)SqlCeTable.ToClr(_values[i], typeof(long)); }
        public float GetFloat(int i) { return (float)SqlCeTable.ToClr(_values[i], typeof(float)); }
        public double GetDouble(int i) { return (double)SqlCeTable.ToClr(_values[i], typeof(double)); }
        public decimal GetDecimal(int i) { return (decimal)SqlCeTable.ToClr(_values[i], typeof(decimal)); }
        public DateTime GetDateTime(int i) { return (DateTime)SqlCeTable.ToClr(_values[i], typeof(DateTime)); }
        public string GetString(int i) { return (string)SqlCeTable.ToClr(_values[i], typeof(string)); }
        public bool IsDBNull(int i) { return _values[i] is DBNull; }

        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
        {
            return SqlCeTable.CopyPart(_values[i] as byte[] ?? new byte[0], fieldOffset, buffer, bufferoffset, length);
        }

        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
        {
            return SqlCeTable.CopyPart((GetString(i) ?? string.Empty).ToCharArray(), fieldoffset, buffer, bufferoffset, length);
        }

        public IDataReader GetData(int i)
        {
            throw new NotSupportedException();
        }
    }
}
