/*
 * Reads UTF-16 strings whose prefix tells null apart from empty. For cache versions above v105, a
 * zero prefix means null and any other prefix is the byte count plus one. Older versions use the
 * plain BinaryReader format.
 */
using System;
using System.IO;
using System.Text;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Helper class to help handle nullable strings.  This will make sure null strings are
    /// persisted as really null.
    /// </summary>
    internal class ServerBinaryReader : BinaryReader
    {
        private bool _supportNullValue;

        public ServerBinaryReader(Stream input, CacheVersion version)
            : base(input, Encoding.Unicode)
        {
            _supportNullValue = (version > CacheVersion.v105);
        }

        public override String ReadString()
        {
            if (!_supportNullValue)
            {
                return base.ReadString();
            }

            if (BaseStream == null)
                throw new FileNotFoundException();
            int byteCount = Read7BitEncodedInt();
            if (byteCount < 0)
                throw new IOException();
            // A zero prefix marks null, while an empty string has a prefix of 1.
            if (byteCount == 0)
                return null;

            // Removes the plus-one bias. For example, a prefix of 7 leaves 6 bytes, and the shift
            // reads them as 3 chars.
            byteCount--;

            char[] textBuffer = ReadChars(byteCount >> 1);
            return new String(textBuffer);
        }
    }
}
