/*
 * Converts objects to and from compact text. SerializeToString runs XmlSerializer, Deflate
 * compression and Base64, in that order, and Deserialize reverses these steps, so the two must be
 * used as a pair with the same type. The stream helpers copy data and move between strings and
 * UTF-8 bytes.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml.Serialization;

namespace SELVEREN.Common {
    public static class SerializationHelpers {
        public static string StringFromStream(Stream stream) {
            // A MemoryStream is read whole through ToArray, whatever its Position; any other
            // stream is read from its current position to its end. Either way, leading and
            // trailing whitespace is trimmed.
            if (stream is MemoryStream) {
                var memoryStream = (MemoryStream)stream;
                byte[] buffer = memoryStream.ToArray();
                return Encoding.UTF8.GetString(buffer, 0, buffer.Length).Trim();
            }

            using (var outputStream = new MemoryStream()) {
                CopyStream(stream, outputStream);
                byte[] buffer = outputStream.ToArray();
                return Encoding.UTF8.GetString(buffer, 0, buffer.Length).Trim();
            }
        }

        public static void CopyStream(this Stream input, Stream output) {
            // Copies in 64 KB chunks until Read returns 0; neither stream is rewound, so copying
            // starts at input's current position.
            var buffer = new byte[65536];

            int read;
            while ((read = input.Read(buffer, 0, buffer.Length)) > 0) {
                output.Write(buffer, 0, read);
            }
        }

        /// <summary>
        /// The caller owns and must dispose the returned stream. The writer is left undisposed
        /// because disposing it would close the stream.
        /// </summary>
        public static Stream GenerateStreamFromString(string s) {
            var stream = new MemoryStream();
            var writer = new StreamWriter(stream);

            writer.Write(s);
            writer.Flush();
            stream.Position = 0;
            return stream;
        }

        public static string SerializeToString(object objectToSerialize) {
            var serializer = new XmlSerializer(objectToSerialize.GetType());

            using (var memoryStream = new MemoryStream()) {
                serializer.Serialize(memoryStream, objectToSerialize);
                // The serializer left the position at the end, and without this rewind CopyStream
                // would read nothing.
                memoryStream.Position = 0;
                using (var outputStream = new MemoryStream()) {
                    using (var zipStream = new DeflateStream(outputStream, CompressionMode.Compress)) {
                        CopyStream(memoryStream, zipStream);
                        // Closing flushes the last compressed block before ToArray; without this
                        // the output would be truncated. ToArray still works after the
                        // MemoryStream is closed.
                        zipStream.Close();
                        return Convert.ToBase64String(outputStream.ToArray());
                    }
                }
            }
        }

        public static T Deserialize<T>(string serializedString) {
            // Input that is not Base64 throws FormatException here, before any decompression.
            using (var stringStream = new MemoryStream(Convert.FromBase64String(serializedString))) {
                return Deserialize<T>(stringStream);
            }
        }

        private static T Deserialize<T>(Stream stream) {
            using (var zipStream = new DeflateStream(stream, CompressionMode.Decompress)) {
                using (var outputStream = new MemoryStream()) {
                    CopyStream(zipStream, outputStream);
                    zipStream.Close();
                    // Rewinds so the deserializer reads the decompressed XML from its start.
                    outputStream.Seek(0, SeekOrigin.Begin);
                    var deserializer = new XmlSerializer(typeof(T));
                    return (T)deserializer.Deserialize(outputStream);
                }
            }
        }
    }
}
