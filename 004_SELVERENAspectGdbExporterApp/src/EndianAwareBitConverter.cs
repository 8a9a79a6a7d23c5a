using System;
using System.Collections.Generic;
using System.Linq;

namespace SELVEREN.Common
{
    /// <summary>
    /// Byte order of a number written as bytes.
    /// </summary>
    public enum Endianness
    {
        Little,
        Big
    }

    /// <summary>
    /// Converts numbers to and from bytes in a given byte order, whatever the machine's own.
    /// </summary>
    public static class EndianAwareBitConverter
    {
        public static byte[] GetBytes(this int value, Endianness endianness)
        {
            byte[] bytes = BitConverter.GetBytes(value);
            if (BitConverter.IsLittleEndian != (endianness == Endianness.Little))
            {
                Array.Reverse(bytes);
            }
            return bytes;
        }

        public static int ToInt32(byte[] value, int startIndex, Endianness endianness)
        {
            byte[] bytes = value.Skip(startIndex).Take(sizeof(int)).ToArray();
            if (BitConverter.IsLittleEndian != (endianness == Endianness.Little))
            {
                Array.Reverse(bytes);
            }
            return BitConverter.ToInt32(bytes, 0);
        }

        /// <summary>
        /// The bytes followed by other bytes.
        /// </summary>
        public static IEnumerable<byte> Append(this IEnumerable<byte> first, IEnumerable<byte> second)
        {
            return first.Concat(second);
        }
    }
}
