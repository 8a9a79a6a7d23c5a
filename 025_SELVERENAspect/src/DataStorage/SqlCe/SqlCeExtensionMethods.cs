using System;
using System.Data.SqlServerCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    /// <summary>
    /// Provides extension methods to the SqlCeResultSet and SqlCeUpdatableRecord classes to enable more succint resuse of 
    /// common code pattens.
    /// </summary>
    public static class SqlCeExtensionMethods
    {
        /// <summary>
        /// Dates outside MIN_DATE_TIME to MAX_DATE_TIME are treated as out of range by
        /// IsDateTimeValid.
        /// </summary>
        private static readonly DateTime MAX_DATE_TIME = new DateTime(9999, 12, 31);
        private static readonly DateTime MIN_DATE_TIME = new DateTime(1753, 01, 01);

        /// <summary>
        /// Gets the ordinal of a column, or -1 if the column name doesn't exist.
        /// </summary>
        /// <param name="resultSet">The result set to perform the operation on.</param>
        /// <param name="columName">The column name of the column you wish to find.</param>
        /// <returns>The column ordinal, or -1 if not found.</returns>
        public static int GetOrdinalSafe(this SqlCeResultSet resultSet, string columName)
        {
            // A missing column surfaces as IndexOutOfRangeException from GetOrdinal and is turned
            // into -1, so callers must check for -1 before using the ordinal.
            try
            {
                int ordinal = resultSet.GetOrdinal(columName);
                return ordinal;
            }
            catch (IndexOutOfRangeException)
            {
                return -1;
            }
        }

        /// <summary>
        /// Gets the ordinal of a column, or -1 if the column name doesn't exist.
        /// </summary>
        /// <param name="updatableRecord">The record to perform the operation on.</param>
        /// <param name="columName">The column name of the column you wish to find.</param>
        /// <returns>The column ordinal, or -1 if not found.</returns>
        public static int GetOrdinalSafe(this SqlCeUpdatableRecord updatableRecord, string columName)
        {
            try
            {
                int ordinal = updatableRecord.GetOrdinal(columName);
                return ordinal;
            }
            catch (IndexOutOfRangeException)
            {
                return -1;
            }
        }

        /// <summary>
        /// Sets a date time on a result set, but will not function if the date time is out of range.
        /// </summary>
        /// <param name="resultSet">The result set to perform the operation on.</param>
        /// <param name="ordinal">The column ordinal to set.</param>
        /// <param name="dateTime">The date time value to set in the specified column.</param>
        public static void SetDateTimeSafe(this SqlCeResultSet resultSet, int ordinal, DateTime dateTime)
        {
            // An out of range date is skipped without any error, and the column keeps whatever
            // value it already held.
            if (IsDateTimeValid(dateTime))
            {
                resultSet.SetDateTime(ordinal, dateTime);
            }
        }

        /// <summary>
        /// Sets a date time on a record, but will not function if the date time is out of range.
        /// </summary>
        /// <param name="updatableRecord">The record to perform the operation on.</param>
        /// <param name="ordinal">The column ordinal to set.</param>
        /// <param name="dateTime">The date time value to set in the specified column.</param>
        public static void SetDateTimeSafe(this SqlCeUpdatableRecord updatableRecord, int ordinal, DateTime dateTime)
        {
            if (IsDateTimeValid(dateTime))
            {
                updatableRecord.SetDateTime(ordinal, dateTime);
            }
        }

        private static bool IsDateTimeValid(DateTime dateTime)
        {
            // Both bounds are inclusive, and MAX_DATE_TIME is midnight, so any time later on
            // 9999-12-31 fails the check.
            return dateTime >= MIN_DATE_TIME && dateTime <= MAX_DATE_TIME;
        }
    }
}
