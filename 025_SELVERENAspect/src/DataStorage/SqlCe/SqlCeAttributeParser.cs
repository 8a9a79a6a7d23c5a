using System;
using System.Data.SqlServerCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    /// <summary>This class helps to convert an attribute value to specific call data type</summary>
    internal static class SqlCeAttributeParser
    {

        /// <summary>Parses a string attribute</summary>
        /// <param name="stringAttribute">string attribute value</param>
        /// <returns>string value that matches the same</returns>
        public static string GetStringFromAttribute(object stringAttribute)
        {
            // A database null becomes an empty string. Any other non-string value becomes null
            // through the "as" cast.
            return stringAttribute == DBNull.Value ? string.Empty : stringAttribute as string;
        }
        
        /// <summary>Parses a int attribute</summary>
        /// <param name="intAttribute">int attribute value</param>
        /// <returns>int value that matches the same</returns>
        public static int GetIntFromAttribute(object intAttribute)
        {
            // A database null reads as 0. A boxed value of any other type makes the cast throw
            // InvalidCastException.
            return intAttribute == DBNull.Value ? default(int) : (int)intAttribute;
        }
        
        /// <summary>Parses a short attribute</summary>
        /// <param name="shortAttribute">short attribute value</param>
        /// <returns>short value that matches the same</returns>
        public static short GetShortFromAttribute(object shortAttribute)
        {
            // The column must hold a boxed short; unboxing an int here throws.
            return shortAttribute == DBNull.Value ? default(short) : (short)shortAttribute;
        }
        
        /// <summary>Parses a double attribute</summary>
        /// <param name="doubleAttribute">double attribute value</param>
        /// <returns>double value that matches the same</returns>
        public static double GetDoubleFromAttribute(object doubleAttribute)
        {
            return doubleAttribute == DBNull.Value ? default(double) : (double)doubleAttribute;
        }
        
        /// <summary>Parses a DateTime attribute</summary>
        /// <param name="dateTimeAttribute">DateTime attribute value</param>
        /// <returns>DateTime value that matches the same</returns>
        public static DateTime GetDateTimeFromAttribute(object dateTimeAttribute)
        {
            return dateTimeAttribute == DBNull.Value ? default(DateTime) : (DateTime)dateTimeAttribute;
        }

        /// <summary>Parses a byte array atribute</summary>
        /// <param name="byteArrayAttribute">byte array attribute value</param>
        /// <returns>byte array value that matches the same</returns>
        public static byte[] GetByteArrayFromAttribute(object byteArrayAttribute)
        {
            // A database null gives an empty array rather than null, so callers can read Length
            // without checking.
            return byteArrayAttribute == DBNull.Value ? new byte[0] : byteArrayAttribute as byte[];
        }

        /// <summary>
        /// A database null reads as Guid.Empty.
        /// </summary>
        public static Guid GetGuidFromAttribute(object guidAttribute)
        {
            return guidAttribute == DBNull.Value ? Guid.Empty : (Guid) guidAttribute;
        }

        /// <summary>
        /// A database null reads as false, so a missing flag cannot be told apart from a stored
        /// false.
        /// </summary>
        public static bool GetBooleanFromAttribute(object booleanAttribute)
        {
            return booleanAttribute == DBNull.Value ? false : (bool) booleanAttribute;
        }
    }

}
