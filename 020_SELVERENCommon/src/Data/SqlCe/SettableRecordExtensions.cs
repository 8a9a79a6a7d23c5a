/*
 * Extension helpers that wrap SQL CE result sets and updatable records in SettableRecord, and look
 * up a column's ordinal without throwing.
 */
using System;
using System.Data.SqlServerCe;

namespace SELVEREN.Common.Data.SqlCe
{
    public static class SettableRecordExtensions
    {
        public static SettableRecord ToSettableRecord(this SqlCeResultSet resultSet)
        {
            return new SettableRecord(resultSet);
        }

        public static SettableRecord ToSettableRecord(this SqlCeUpdatableRecord updatableRecord)
        {
            return new SettableRecord(updatableRecord);
        }

        public static bool TryGetOrdinal(this ISettableRecord record, string columName, out int ordinal)
        {
            try
            {
                // GetOrdinal throws IndexOutOfRangeException for an unknown column name. That case
                // becomes false with ordinal -1, and any other exception still propagates.
                ordinal = record.Record.GetOrdinal(columName);
                return true;
            }
            catch (IndexOutOfRangeException)
            {
                ordinal = -1;
                return false;
            }
        }
    }
}
