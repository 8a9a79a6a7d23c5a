/*
 * Interface for writing values into a record by column ordinal, with one typed setter per value
 * kind, bulk and default setters, and two name-based setters for boolean and string fields.
 */
using System;
using System.Data;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// Provides access methods for setting values by field name (helps abstract changing "internal" field names between versions).
    /// </summary>
    public interface ISettableRecord
    {
        /// <summary>
        /// Gives the read side of the same record, whose IDataRecord.GetOrdinal can turn a field
        /// name into the ordinal the setters below take.
        /// </summary>
        IDataRecord Record { get; }
        void SetBoolean(int ordinal, bool value);
        void SetByte(int ordinal, byte value);
        /// <summary>
        /// Parameters follow the IDataRecord.GetBytes pattern: dataIndex is a position within the
        /// field, and length items are taken from buffer starting at bufferIndex.
        /// </summary>
        void SetBytes(int ordinal, long dataIndex, byte[] buffer, int bufferIndex, int length);
        void SetChar(int ordinal, char value);
        void SetChars(int ordinal, long dataIndex, char[] buffer, int bufferIndex, int length);
        void SetDateTime(int ordinal, DateTime value);
        void SetDecimal(int ordinal, decimal value);
        void SetDefault(int ordinal);
        void SetDouble(int ordinal, double value);
        void SetFloat(int ordinal, float value);
        void SetGuid(int ordinal, Guid value);
        void SetInt16(int ordinal, short value);
        void SetInt32(int ordinal, int value);
        void SetInt64(int ordinal, long value);
        void SetString(int ordinal, string value);
        void SetValue(int ordinal, object value);
        void SetValues(object[] values);

        /// <summary>
        /// These return a bool so a caller can see whether a field could be set under the given
        /// name.
        /// </summary>
        bool TrySetBoolean(string fieldName, bool value);
        bool TrySetString(string fieldName, string value);
    }
}
