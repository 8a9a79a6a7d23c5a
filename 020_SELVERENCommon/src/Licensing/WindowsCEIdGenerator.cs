/*
 * Builds a device registration code of the form XXXX-XXXX-XXXX. It asks the device for a 12-byte
 * unique ID salted with the caller's string, converts the bytes to hex and keeps the last 12 hex
 * digits. The same device gives different codes for different salts.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;

namespace SELVEREN.Common.Licensing {
    public class WindowsCEIdGenerator {
        private const int IdLength = 12;

        public string GetUniqueId(string salt) {
            var idStringForHashing = new StringBuilder();
            var unicodeEncoder = new UnicodeEncoding();
            byte[] appSalt = unicodeEncoder.GetBytes(salt);

            // The salt is encoded as UTF-16 at 2 bytes per character, so the 8-byte check means 4
            // characters, as the message says; "abc" gives 6 bytes and throws.
            if (appSalt.Length < 8) {
                const int minimumAppSaltLength = 4;
                string message = String.Format(
                    "Unable to use application salt. The application salt string must be at least {0} characters in length",
                    minimumAppSaltLength);
                throw new ArgumentException(message, "salt");
            }

            var deviceId = new byte[IdLength];
            uint size;

            try {
                size = (uint) deviceId.Length;
                // The size variable is passed as the buffer length and receives the call's output.
                // The 12-byte buffer then becomes 24 hex digits, of which the last 12 are kept.
                NativeMethods.GetDeviceUniqueID(appSalt, appSalt.Length, 1, deviceId, out size);
            }
            catch (Win32Exception) {
                throw;
            }

            idStringForHashing.Append(BitConverter.ToString(deviceId));
            idStringForHashing = idStringForHashing.Replace("-", String.Empty);

            if (idStringForHashing.Length < IdLength) {
                throw new Exception(
                    String.Format("Unable to obtain registration code with length of {0} characters", IdLength));
            }

            string uniqueIDLast12Digits = idStringForHashing.ToString().Substring(
                idStringForHashing.Length - IdLength, IdLength);
            // The second dash goes at 9, not 8, because the first insert shifted the text;
            // "0123456789AB" becomes "0123-4567-89AB".
            uniqueIDLast12Digits = uniqueIDLast12Digits.Insert(4, "-");
            uniqueIDLast12Digits = uniqueIDLast12Digits.Insert(9, "-");
            return uniqueIDLast12Digits;
        }
    }
}
