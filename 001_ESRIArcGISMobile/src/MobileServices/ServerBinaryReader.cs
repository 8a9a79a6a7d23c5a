/*
 * A binary reader for server cache data that reads strings as UTF-16. Newer cache versions also
 * allow a null string.
 */
using System;
using System.IO;
using System.Text;
namespace ESRI.ArcGIS.Mobile.MobileServices
{
    internal class ServerBinaryReader : BinaryReader
    {
        private bool _supportNullValue;
        public ServerBinaryReader(Stream input, CacheVersion version)
            : base(input, Encoding.Unicode)
        {
            // 7 stands for 9.2
            _supportNullValue = version > CacheVersion.Version_9_2;
        }

        /// <summary>
        /// For newer caches the length prefix counts bytes plus one, with 0 meaning null. For
        /// example, a prefix of 11 gives 10 bytes, which is 5 UTF-16 characters.
        /// </summary>
        public override string ReadString()
        {
            if (!_supportNullValue)
                return base.ReadString();

            if (this.BaseStream == null)
                throw new FileNotFoundException();

            int strLen = Read7BitEncodedInt();
            if (strLen < 0)
                throw new IOException();
            if (strLen == 0)
                return null;

            strLen -= 1;
            char[] ch = ReadChars(strLen >> 1);
            return new String(ch);
        }
    }
}
