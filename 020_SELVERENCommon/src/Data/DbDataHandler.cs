/*
 * Reads typed values from IDataRecord columns by ordinal. Database nulls become a fixed default:
 * false, 0, an empty array, DateTime.MinValue, Guid.Empty or a null string. The nullable variants
 * return null instead. The Try methods first resolve a column name to an ordinal and return null
 * when none is found. The class also holds integer-to-boolean conversions and a date range check.
 */
using System;
using System.Data;

namespace SELVEREN.Common.Data
{
    public class DbDataHandler
    {

        public bool GetBoolean(int ordinal, IDataRecord record)
        {
            var retVal = !record.IsDBNull(ordinal) && record.GetBoolean(ordinal);
            return retVal;
        }

        /// <summary>
        /// Only exactly 1 is true; 0, 2 and -1 are all false.
        /// </summary>
        public bool GetBoolean(long value)
        {
            return value == 1;
        }

        public bool GetBoolean(Int32 value)
        {
            return value == 1;
        }

        public byte[] GetByteArray(int ordinal, IDataRecord record)
        {
            if (record.IsDBNull(ordinal))
            {
                return new byte[0];
            }
            // A non-null value that is not a byte array gives null through the as cast, unlike the
            // empty array returned for a database null.
            var retVal = record.GetValue(ordinal) as byte[];
            return retVal;

        }

        public DateTime GetDateTime(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetDateTime(ordinal);
            }
            return DateTime.MinValue;
        }

        /// <summary>
        /// Determines if a given date and time are within acceptable range for the database
        /// </summary>
        /// <param name="dateTime">The variable to check</param>
        /// <returns>Whether or not the given time is valid for all databases in use</returns>
        public static bool IsValidDateTime(DateTime dateTime)
        {
            // Both bounds are inclusive and fall at midnight, so 1753-01-01 00:00 passes and
            // 1752-12-31 fails.
            DateTime upperThreshold = new DateTime(9999, 12, 31);
            DateTime lowerThreshold = new DateTime(1753, 01, 01);

            // Make sure the given value fits within the accepted range of any database we support
            return (dateTime >= lowerThreshold) && (dateTime <= upperThreshold);
        }

        public double GetDouble(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetDouble(ordinal);
            }
            return 0;
        }

        public short GetInt16(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetInt16(ordinal);
            }
            return 0;
        }

        public Int32 GetInt32(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetInt32(ordinal);
            }
            return 0;
        }

        public Guid GetGuid(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetGuid(ordinal);
            }
            return Guid.Empty;
        }

        public Guid? GetNullableGuid(int ordinal, IDataRecord record)
        {
            return record.IsDBNull(ordinal) ? null : (Guid?)record.GetGuid(ordinal);
        }

        public short? GetNullableInt16(int ordinal, IDataRecord record)
        {
            return record.IsDBNull(ordinal) ? null : (short?) record.GetInt16(ordinal);
        }

        public Int32? GetNullableInt32(int ordinal, IDataRecord record)
        {
            return record.IsDBNull(ordinal) ? null : (Int32?)record.GetInt32(ordinal);
        }

        public Int32? GetNullableInt32(object value)
        {
            // Only DBNull.Value maps to null. Other values go through Convert.ToInt32, so the
            // string "12" gives 12 and a null reference gives 0.
            return value == DBNull.Value ? null : (Int32?)Convert.ToInt32(value);
        }

        /// <summary>
        /// A database null gives null here, while the object overload below gives an empty string.
        /// </summary>
        public string GetString(int ordinal, IDataRecord record)
        {
            if (!record.IsDBNull(ordinal))
            {
                return record.GetString(ordinal);
            }
            return null;
        }

        public string GetString(object value)
        {
            // A value that is neither DBNull nor a string throws InvalidCastException.
            return value == DBNull.Value ? string.Empty : (string)value;
        }

        public bool? TryGetBoolean(string fieldName, IDataRecord record)
        {
            int ordinal;
            var hasOrdinal = record.TryGetOrdinal(fieldName, out ordinal);
            // A missing column gives null, while a present column holding a database null gives
            // false through GetBoolean.
            return hasOrdinal ? (bool?)GetBoolean(ordinal, record) : null;
        }

        public string TryGetString(string fieldName, IDataRecord record)
        {
            int ordinal;
            var hasOrdinal = record.TryGetOrdinal(fieldName, out ordinal);
            // A missing column and a database null both give null, so callers cannot tell them
            // apart.
            return hasOrdinal ? GetString(ordinal, record) : null;
        }
    }
}
