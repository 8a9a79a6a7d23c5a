using System;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    /// <summary>
    /// This will chunk binary data for SqlCe updateable record or result set.
    /// <para />
    /// SqlCe Updateable Record: designed for the writing of binary data.
    /// <para />
    /// SqlCe Results Set: used for reading of binary data.
    /// <para />
    /// It is possible that the Results Set does not need this chunker to read
    /// binary data because it does not appear to have a problem reading it all at once.
    /// However, it has not been thoroughly tested yet and should not be assumed.
    /// </summary>
    public class SqlCeBinaryValueChunker : IBinaryChunker
    {
        private readonly SqlCeUpdatableRecord _updateableRecord;
        private readonly SqlCeResultSet _resultSet;
        private readonly int _ordinal;
        /// <summary>
        /// Offset of the next byte to read. It advances by the count each call returns, so a single
        /// chunker walks the value once, from the start.
        /// </summary>
        private long _currentIndex;

        /// <summary>
        /// Reading side: takes bytes from the column at ordinal in the result set's current row.
        /// </summary>
        public SqlCeBinaryValueChunker(SqlCeResultSet resultSet, int ordinal)
        {
            if (resultSet == null)
                throw new ArgumentNullException("resultSet");

            _resultSet = resultSet;
            _ordinal = ordinal;
        }

        /// <summary>
        /// Writing side: reads the value back through GetBytes on the record at ordinal.
        /// </summary>
        public SqlCeBinaryValueChunker(SqlCeUpdatableRecord updateableRecord, int ordinal)
        {
            if (updateableRecord == null)
                throw new ArgumentNullException("updateableRecord");

            _updateableRecord = updateableRecord;
            _ordinal = ordinal;
        }

        #region IBinaryChunker Members

        /// <summary>
        /// Fills buffer starting at the current offset and returns the byte count. A return of 0
        /// means the value is exhausted. Each constructor sets exactly one source.
        /// </summary>
        public int FillNextChunk(byte[] buffer)
        {
            if (_resultSet != null)
            {
                long retVal = _resultSet.GetBytes(_ordinal, _currentIndex, buffer, 0, buffer.Length);
                _currentIndex += retVal;
                // The cast cannot overflow, because the count is bounded by buffer.Length.
                return (int) retVal;
            }
            else
            {
                long retVal = _updateableRecord.GetBytes(_ordinal, _currentIndex, buffer, 0, buffer.Length);
                _currentIndex += retVal;
                return (int)retVal;
            }
        }

        #endregion

        /// <summary>
        /// Dispose of resources held by instance of this class.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Holds nothing of its own to release. The record or result set stays owned by the caller.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }
    }
}
