using System;
using System.Data;

namespace SELVEREN.Common.Data
{
    public static class DataRecordExtensions
    {
        /// <summary>
        /// Attempts to get the ordinal of the column with the specified name. 
        /// </summary>
        /// <param name="record">The record to search.</param>
        /// <param name="columName">The name of the column for which to search.</param>
        /// <param name="ordinal">Out. The ordinal of the column, if it exists. -1 if the column does not exist.</param>
        /// <returns><c>true</c> if the specified column exists; otherwise <c>false</c>.</returns>
        public static bool TryGetOrdinal(this IDataRecord record, string columName, out int ordinal)
        {
	        // GetOrdinal reports an unknown column by throwing IndexOutOfRangeException. Only that
	        // exception turns into false; all others propagate.
	        try
	        {
                ordinal = record.GetOrdinal(columName);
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
