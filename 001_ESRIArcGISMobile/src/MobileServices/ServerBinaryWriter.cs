using System;
using System.IO;
using System.Text;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// BinaryWriter class for writing binary data with specfic cache version
    /// </summary>
    internal class ServerBinaryWriter : BinaryWriter
    {
        private bool _supportNullValue;

        public ServerBinaryWriter(Stream output, CacheVersion version)
            : base(output, Encoding.Unicode)
        {
            // Only caches newer than Version9_3 can carry a null string. For older caches a null
            // is written as an empty string.
            _supportNullValue = version > CacheVersion.Version9_3;
        }

        /// <summary>
        /// Comparing to base class, write a null string without 
        /// throwing ArgumentNullException.
        /// </summary>
        /// <param name="value"></param>
        public override void Write(string value)
        {
            if (!_supportNullValue)
            {
                if (value == null)
                {
                    value = string.Empty;
                }
                base.Write(value);
            }
            else
            {
                if (value == null)
                {
                    //write default encoding
                    this.Write((byte)0);
                }
                else
                {
                    // For example, "ab" is 4 UTF-16 bytes, so the prefix written is 5. An empty
                    // string writes prefix 1, and null writes a single 0 byte.
                    byte[] bytes = Encoding.Unicode.GetBytes(value);
                    //we don't know which encoding will be used on server so use magic number, which will equal 1
                    //when interpret as 7-bit encoded int, 0 being null, 1 being empty string, 2 being one character etc.
                    Write7BitEncodedInt(bytes.Length + 1);
                    this.OutStream.Write(bytes, 0, bytes.Length);
                }
            }
        }
    }
}
