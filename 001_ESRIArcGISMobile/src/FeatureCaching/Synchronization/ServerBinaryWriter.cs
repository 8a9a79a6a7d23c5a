using System.IO;
using System.Text;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Helper class to help handle nullable strings.  This will make sure null strings are
    /// persisted as really null.
    /// </summary>
    internal class ServerBinaryWriter : BinaryWriter
    {
        /// <summary>
        /// Set once from the cache version. Only versions after v105 use the nullable string layout
        /// below.
        /// </summary>
        private bool _supportNullValue;

        public ServerBinaryWriter(Stream output, CacheVersion version)
            : base(output, Encoding.Unicode)
        {
            _supportNullValue = (version > CacheVersion.v105);
        }

        public override void Write(string value)
        {
            if (!_supportNullValue)
            {
                // Older layouts have no null marker, so null is stored as an empty string and
                // reads back as "".
                if (value == null) { value = string.Empty;}
                base.Write(value);
                return;
            }

            if (value == null)
            {
                // A length prefix of 0 is kept for null. Real strings always have a prefix of at
                // least 1.
                Write((byte)0); // Special signature for Null.
                return;
            }

            byte[] buffer = Encoding.Unicode.GetBytes(value);
            // The prefix is the UTF-16 byte count plus one, so "" writes 1 and "ab" (4 bytes)
            // writes 5. ServerBinaryReader subtracts the 1.
            Write7BitEncodedInt(buffer.Length + 1);
            base.OutStream.Write(buffer, 0, buffer.Length);
        }

    }
}
