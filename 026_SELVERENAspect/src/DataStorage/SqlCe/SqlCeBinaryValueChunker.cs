/*
 * Reads a binary column in buffer-sized pieces from either a result set or an updatable record,
 * depending on which constructor was used. The other source stays null, and that null picks the
 * branch taken in FillNextChunk.
 */
using System;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.DataStorage.SqlCe {
    public class SqlCeBinaryValueChunker : IBinaryChunker, IDisposable {
        private readonly SqlCeUpdatableRecord _updateableRecord;
        private readonly SqlCeResultSet _resultSet;
        private readonly int _ordinal;
        /// <summary>
        /// Byte offset of the next read within the column value; it only ever grows, so a chunker
        /// cannot be rewound.
        /// </summary>
        private long _currentIndex;

        public SqlCeBinaryValueChunker(SqlCeResultSet resultSet, int ordinal) {
            if(resultSet == null) {
                throw new ArgumentNullException("resultSet");
            }
            _resultSet = resultSet;
            _ordinal = ordinal;
        }

        public SqlCeBinaryValueChunker(SqlCeUpdatableRecord updateableRecord, int ordinal) {
            if(updateableRecord == null) {
                throw new ArgumentNullException("updateableRecord");
            }
            _updateableRecord = updateableRecord;
            _ordinal = ordinal;
        }

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Each call resumes at the saved offset: with a 4096-byte buffer and a 10000-byte value,
        /// reads start at 0, 4096 and 8192 and return 4096, 4096 and 1808.
        /// </summary>
        public int FillNextChunk(byte[] buffer) {
            if (_resultSet != null) {
                long charsRead = _resultSet.GetBytes(_ordinal, _currentIndex, buffer, 0, buffer.Length);

                _currentIndex += charsRead;
                return (int)charsRead;
            } else {
                long charsRead = _updateableRecord.GetBytes(_ordinal, _currentIndex, buffer, 0, buffer.Length);

                _currentIndex += charsRead;
                return (int)charsRead;
            }
        }

        protected virtual void Dispose(bool disposing) {}
    }
}
