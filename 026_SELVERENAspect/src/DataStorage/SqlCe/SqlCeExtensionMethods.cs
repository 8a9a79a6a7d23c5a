namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    using System;
    using System.Data.SqlServerCe;

    /// <summary>
    /// Provides additional support methods for dealing with the SqlCe dataase
    /// </summary>
    public static class SqlCeExtensionMethods
    {
        #region Constants
        /// <summary>
        /// SQL Server Compact datetime columns take only 1753-01-01 through 9999-12-31; these
        /// bounds keep writes inside that range.
        /// </summary>
        private static readonly DateTime MAX_DATE_TIME = new DateTime(9999, 12, 31);
        private static readonly DateTime MIN_DATE_TIME = new DateTime(1753, 1, 1);
        #endregion

        /// <summary>
        /// Gets the column ordinal, given the column name.
        /// </summary>
        /// <param name="resultSet">The resultSet.</param>
        /// <param name="columName">Name of the colum.</param>
        /// <returns>The zero-based column ordinal.</returns>
        public static int GetOrdinalSafe(this SqlCeResultSet resultSet, string columName)
        {
            try
            {
                // GetOrdinal throws IndexOutOfRangeException for an unknown column; this turns
                // that into -1 so callers can test for a missing column.
                return resultSet.GetOrdinal(columName);
            }
            catch (IndexOutOfRangeException)
            {
                return -1;
            }
        }

        /// <summary>
        /// Gets the column ordinal, given the column name.
        /// </summary>
        /// <param name="updatableRecord">The resultSet.</param>
        /// <param name="columName">Name of the colum.</param>
        /// <returns>The zero-based column ordinal.</returns>
        public static int GetOrdinalSafe(this SqlCeUpdatableRecord updatableRecord, string columName)
        {
            try
            {
                return updatableRecord.GetOrdinal(columName);
            }
            catch (IndexOutOfRangeException)
            {
                return -1;
            }
        }


        /// <summary>
        /// Sets a DateTime field in the current record, if possible.
        /// </summary>
        /// <param name="resultSet">The updatable record.</param>
        /// <param name="ordinal">The zero-based column ordinal.</param>
        /// <param name="dateTime">The date to enter.</param>
        public static void SetDateTimeSafe(this SqlCeResultSet resultSet, int ordinal, DateTime dateTime)
        {
            // A date outside the supported range is skipped silently and the column keeps its
            // current value, for example DateTime.MinValue.
            if (IsDateTimeValid(dateTime))
            {
                resultSet.SetDateTime(ordinal, dateTime);
            }
        }

        /// <summary>
        /// Sets a DateTime field in the current record, if possible.
        /// </summary>
        /// <param name="updatableRecord">The updatable record.</param>
        /// <param name="ordinal">The zero-based column ordinal.</param>
        /// <param name="dateTime">The date to enter.</param>
        public static void SetDateTimeSafe(this SqlCeUpdatableRecord updatableRecord, int ordinal, DateTime dateTime)
        {
            if (IsDateTimeValid(dateTime))
            {
                updatableRecord.SetDateTime(ordinal, dateTime);
            }
        }

        #region Private Methods

        private static bool IsDateTimeValid(DateTime dateTime)
        {
            // Both ends are inclusive, but MAX_DATE_TIME is midnight, so any time later on
            // 9999-12-31 counts as invalid.
            return dateTime >= MIN_DATE_TIME && dateTime <= MAX_DATE_TIME;
        }
        #endregion
    }
}
