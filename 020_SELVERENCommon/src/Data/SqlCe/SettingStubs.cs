/*
 * Pairs of converters that turn typed setting values into strings for storage and parse them back.
 * Each "In" delegate formats a value and its matching "Out" delegate parses it.
 */
using System;
using System.Globalization;

namespace SELVEREN.Common.Data.SqlCe
{
    public static class SettingStubs
    {
        public static readonly Func<string, string> StringIn = (string value) => value;
        public static readonly Func<string, string> StringOut = (string value) => value;

        public static readonly Func<int, string> IntIn = (int value) => value.ToString(CultureInfo.InvariantCulture);
        public static readonly Func<string, int> IntOut = (string value) => int.Parse(value);

        public static readonly Func<double, string> DoubleIn = (double value) => value.ToString(CultureInfo.InvariantCulture);
        public static readonly Func<string, double> DoubleOut = (string value) => double.Parse(value, CultureInfo.InvariantCulture);

        /// <summary>
        /// The value is shifted to UTC before formatting with the round-trip "o" pattern, so the
        /// text carries full tick precision. DateTimeOut must parse exactly that same pattern.
        /// </summary>
        public static readonly Func<DateTime, string> DateTimeIn = (DateTime value) => value.ToUniversalTime().ToString("o");
        public static readonly Func<string, DateTime> DateTimeOut = (string value) => DateTime.ParseExact(value, "o", CultureInfo.InvariantCulture);
    }
}
