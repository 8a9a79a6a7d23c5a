/*
 * Wraps either a SqlCe result set or an updatable record and forwards each setter to whichever one
 * it was built with. Each constructor fills exactly one backing field, so in every Set method only
 * one of the two null-checked branches runs. Record exposes that same object as an IDataRecord for
 * reading. SetString turns empty text into a database null. The TrySet methods find a column by
 * name before setting it.
 */
using System;
using System.Data;
using System.Data.SqlServerCe;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// A wrapper class around SqlCeResultSet and SqlCeUpdatableRecord that allows updating the fields in the underlying record.
    /// </summary>
    public class SettableRecord : ISettableRecord
    {
        /// <summary>
        /// Exactly one of these two fields is non-null, and the constructor that was called decides
        /// which one.
        /// </summary>
        private readonly SqlCeResultSet _resultSet;
        private readonly SqlCeUpdatableRecord _updatableRecord;

        /// <summary>
        /// Instantiates a <see cref="SettableRecord"/> from a <see cref="SqlCeResultSet"/>.
        /// </summary>
        /// <param name="resultSet"></param>
        public SettableRecord(SqlCeResultSet resultSet)
        {
            if (resultSet == null)
                throw new ArgumentNullException("resultSet");

            // Record points at the same object, so values read through Record reflect the setters
            // called here.
            _resultSet = resultSet;
            Record = resultSet;
        }

        /// <summary>
        /// Instantiates a <see cref="SettableRecord"/> from a <see cref="SqlCeUpdatableRecord"/>.
        /// </summary>
        /// <param name="updatableRecord"></param>
        public SettableRecord(SqlCeUpdatableRecord updatableRecord)
        {
            if (updatableRecord == null)
                throw new ArgumentNullException("updatableRecord");
            _updatableRecord = updatableRecord;
            Record = updatableRecord;
        }
        
        /// <summary>
        /// Gets the underlying sql ce record.
        /// </summary>
        public IDataRecord Record { get; private set; }

        /// <summary>
        /// Every setter follows this pattern. The ordinal is passed through unchecked, so an
        /// out-of-range column is left for the SqlCe call to reject.
        /// </summary>
        public void SetBoolean(int ordinal, bool value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetBoolean(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetBoolean(ordinal, value);
            }
        }

        public void SetByte(int ordinal, byte value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetByte(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetByte(ordinal, value);
            }
        }

        /// <summary>
        /// All five arguments go to the SqlCe SetBytes unchanged. This class does not check the
        /// offsets or the length against the buffer.
        /// </summary>
        public void SetBytes(int ordinal, long dataIndex, byte[] buffer, int bufferIndex, int length)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetBytes(ordinal, dataIndex, buffer, bufferIndex, length);
            }
            if (_resultSet != null)
            {
                _resultSet.SetBytes(ordinal, dataIndex, buffer, bufferIndex, length);
            }
        }

        public void SetChar(int ordinal, char value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetChar(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetChar(ordinal, value);
            }
        }

        public void SetChars(int ordinal, long dataIndex, char[] buffer, int bufferIndex, int length)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetChars(ordinal, dataIndex, buffer, bufferIndex, length);
            }
            if (_resultSet != null)
            {
                _resultSet.SetChars(ordinal, dataIndex, buffer, bufferIndex, length);
            }
        }

        public void SetDateTime(int ordinal, DateTime value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetDateTime(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetDateTime(ordinal, value);
            }
        }

        public void SetDecimal(int ordinal, decimal value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetDecimal(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetDecimal(ordinal, value);
            }
        }

        /// <summary>
        /// No value is supplied. What the column receives is decided by the SqlCe call.
        /// </summary>
        public void SetDefault(int ordinal)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetDefault(ordinal);
            }
            if (_resultSet != null)
            {
                _resultSet.SetDefault(ordinal);
            }
        }

        public void SetDouble(int ordinal, double value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetDouble(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetDouble(ordinal, value);
            }
        }

        public void SetFloat(int ordinal, float value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetFloat(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetFloat(ordinal, value);
            }
        }

        public void SetGuid(int ordinal, Guid value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetGuid(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetGuid(ordinal, value);
            }
        }

        public void SetInt16(int ordinal, short value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetInt16(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetInt16(ordinal, value);
            }
        }

        public void SetInt32(int ordinal, int value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetInt32(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetInt32(ordinal, value);
            }
        }

        public void SetInt64(int ordinal, long value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetInt64(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetInt64(ordinal, value);
            }
        }

        /// <summary>
        /// Null and empty text both go through SetValue with null, so an empty string can't be
        /// stored through this method. For example, SetString(2, "") leaves column 2 as a database
        /// null.
        /// </summary>
        public void SetString(int ordinal, string value)
        {
            if (_updatableRecord != null)
            {
                if (string.IsNullOrEmpty(value))
                {
                    _updatableRecord.SetValue(ordinal, null);
                }
                else
                {
                    _updatableRecord.SetString(ordinal, value);
                }
            }
            if (_resultSet != null)
            {
                if (string.IsNullOrEmpty(value))
                {
                    _resultSet.SetValue(ordinal, null);
                    // Returning here skips SetString. Because only one backing field is ever set,
                    // the earlier branch has already been skipped and nothing is left to do.
                    return;
                }
                _resultSet.SetString(ordinal, value);
            }
        }

        public void SetValue(int ordinal, object value)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetValue(ordinal, value);
            }
            if (_resultSet != null)
            {
                _resultSet.SetValue(ordinal, value);
            }
        }

        /// <summary>
        /// The array is handed over whole, and its positions are taken as column ordinals by the
        /// SqlCe call.
        /// </summary>
        public void SetValues(object[] values)
        {
            if (_updatableRecord != null)
            {
                _updatableRecord.SetValues(values);
            }
            if (_resultSet != null)
            {
                _resultSet.SetValues(values);
            }
        }

        /// <summary>
        /// Resolves fieldName to an ordinal with DataRecordExtensions.TryGetOrdinal on whichever
        /// object is set, then writes the value to that column. Returns false when the lookup
        /// fails.
        /// </summary>
        public bool TrySetBoolean(string fieldName, bool value)
        {
            var ordinal = 0;
            var success = false;

            if (_updatableRecord != null)
                success = DataRecordExtensions.TryGetOrdinal(_updatableRecord, fieldName, out ordinal);

            if (_resultSet != null)
                success = DataRecordExtensions.TryGetOrdinal(_resultSet, fieldName, out ordinal);

            // Ordinal 0 also counts as failure. So a name that matches the first column returns
            // false and writes nothing.
            if (!success || ordinal == 0)
                return false;

            if (_updatableRecord != null)
                _updatableRecord.SetBoolean(ordinal, value);

            if (_resultSet != null)
                _resultSet.SetBoolean(ordinal, value);

            return true;
        }

        /// <summary>
        /// Uses the same name lookup as TrySetBoolean, including the rejection of ordinal 0. It
        /// does not apply SetString's empty-to-null rule: the value goes straight to the SqlCe
        /// SetString.
        /// </summary>
        public bool TrySetString(string fieldName, string value)
        {
            var ordinal = 0;
            var success = false;

            if (_updatableRecord != null)
                success = DataRecordExtensions.TryGetOrdinal(_updatableRecord, fieldName, out ordinal);

            if (_resultSet != null)
                success = DataRecordExtensions.TryGetOrdinal(_resultSet, fieldName, out ordinal);

            if (!success || ordinal == 0)
                return false;

            if (_updatableRecord != null)
                _updatableRecord.SetString(ordinal, value);

            if (_resultSet != null)
                _resultSet.SetString(ordinal, value);

            return true;
        }


    }
}
