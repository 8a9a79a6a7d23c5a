/*
 * Converts raw column values from SQL Server Compact readers into typed values, turning a database
 * null into a fixed default per type: empty string, zero, default DateTime, empty byte array,
 * Guid.Empty or false.
 */
using System;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    internal static class SqlCeAttributeParser
    {
        public static string GetStringFromAttribute(object stringAttribute)
        {
            if (stringAttribute == DBNull.Value)
            {
                return string.Empty;
            }

            // A non-null value that is not a string gives null here rather than throwing.
            return stringAttribute as string;
        }

        public static int GetIntFromAttribute(object intAttribute)
        {
            if (intAttribute == DBNull.Value)
            {
                return 0;
            }

            // Unboxing needs the exact boxed type, so a column that yields a short or a long
            // throws InvalidCastException here instead of being widened; the same holds for the
            // other value casts below.
            return (int) intAttribute;
        }

        public static short GetShortFromAttribute(object shortAttribute)
        {
            if (shortAttribute == DBNull.Value)
            {
                return 0;
            }

            return (short) shortAttribute;
        }

        public static double GetDoubleFromAttribute(object doubleAttribute)
        {
            if (doubleAttribute == DBNull.Value)
            {
                return 0;
            }

            return (double) doubleAttribute;
        }

        public static DateTime GetDateTimeFromAttribute(object dateTimeAttribute)
        {
            if (dateTimeAttribute == DBNull.Value)
            {
                return new DateTime();
            }

            return (DateTime) dateTimeAttribute;
        }

        public static byte[] GetByteArrayFromAttribute(object byteArrayAttribute)
        {
            if (byteArrayAttribute == DBNull.Value)
            {
                // A null column gives an empty array, not null, so callers can read Length without
                // a check.
                return new byte[0];
            }

            return byteArrayAttribute as byte[];
        }

        public static Guid GetGuidFromAttribute(object guidAttribute)
        {
            if (guidAttribute == DBNull.Value)
            {
                return Guid.Empty;
            }

            return (Guid) guidAttribute;
        }

        public static bool GetBooleanFromAttribute(object booleanAttribute)
        {
            if (booleanAttribute == DBNull.Value)
            {
                return false;
            }

            return (bool) booleanAttribute;
        }
    }
}
