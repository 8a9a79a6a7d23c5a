using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Globalization;

namespace SELVEREN.Common.Licensing
{
    public class CryptoSharp
    {
        private static readonly byte[] Bytes = Encoding.ASCII.GetBytes("CHANGEME");

        public const int DecryptionHexKeyLength = 48;
        public const int TextToEncryptLength    = 16;

        public const string SEPARATOR = " - ";

        private string _cryptedString;
        private string _originalString;

        public CryptoSharp()
        {
            _originalString = "";
            _cryptedString = "";
        }

        public string Encrypt(string textToEncrypt)
        {
            _originalString = textToEncrypt;

            // Validate input string
            if (string.IsNullOrEmpty(_originalString))
            {
                throw new InvalidOperationException("The string which needs to be encrypted cannot be null.");
            }

            if (textToEncrypt.Length != TextToEncryptLength)
            {
                throw new ArgumentOutOfRangeException("The string must be exactly " + TextToEncryptLength + " characters long.");
            }

            // Now encrypt
            var des = new DESCryptoServiceProvider();
            var memStream = new MemoryStream();
            var cryptStream = new CryptoStream(memStream, des.CreateEncryptor(Bytes, Bytes), CryptoStreamMode.Write);
            var writer = new StreamWriter(cryptStream);
            writer.Write(_originalString);
            writer.Flush();

            cryptStream.FlushFinalBlock();
            writer.Flush();

            _cryptedString = Convert.ToBase64String(memStream.GetBuffer(), 0, (int)memStream.Length);

            var hexOut = ByteArrayToHexString(memStream.GetBuffer(), (int)memStream.Length);

            return hexOut;
        }

        /// <sumary>
        /// This allows the encryption process to store a level within an unlock code.  It requires a 12-character unlock code in order to embed a level.
        /// the other 4 characters are provided by cryptosharp's decryption process.
        /// </sumary>
      
        public static string EmbedLevelIntoUnlockCode(string shorterKey, int levelToEmbed)
        {
            var rand = new Random(Environment.TickCount);

            var m = rand.Next(1, TextToEncryptLength);

            //This should be 4 characters long, ie a 16-bit number.
            var levelStr = levelToEmbed.ToString("X4");
            var returnString = string.Empty;

            //we intentionally do not store any information about what the "next m-value" 
            //is, because by the time it's time to decrypt, we will no longer know that
            //other data
            var next = 0;
            var j    = 0;
            var k    = 0;
            for (int i = 0; j + k < 12; i++)
            {
                next += i;
                if (i > 0 && 
                    ((next % m == 0) || (i % m == 1)))
                {
                    if (j < levelStr.Length)
                    {
                        returnString += levelStr[j];
                        ++j;
                        continue;
                    }
                }

                if (k < shorterKey.Length)
                {
                    returnString += shorterKey[k];
                    ++k;
                }
            }

            return returnString + (m-1).ToString("X1");
        }

        /// <sumary>
        /// This allows the decryption process to recover levels embedded within an unlock code.  It should return false (and level should = -1)
        /// if the validation fails.  Otherwise, unlock code and level should contain the appropriate values.
        /// </sumary>
        public static bool TryExtractUnlockCodeAndLevel(string key, out string unlockCode, out int level)
        {
            key = key.Replace(SEPARATOR, String.Empty);

            try
            {
                var n = int.Parse(key[key.Length - 1].ToString(CultureInfo.InvariantCulture), NumberStyles.HexNumber) + 1;
                var next = 0;
                var i = 0;
                var key_str = new StringBuilder();
                var level_str = new StringBuilder();

                for (int count = 0; i < 12; ++count)
                {
                    next += count;
                    if (count > 0 && 
                        ((next % n == 0) || (count % n == 1)))
                    {
                        if (level_str.Length < 4)
                        {
                            level_str.Append(key[i]);
                            ++i;
                            continue;
                        }
                    }

                    if (key_str.Length < 8)
                    {
                        key_str.Append(key[i]);
                        ++i;
                    }
                    else if (count > 255) //avoid infinite loop
                    {
                        unlockCode = null;
                        level = -1;
                        return false;
                    }
                }

                unlockCode = key_str.ToString();
                level = int.Parse(level_str.ToString(), NumberStyles.HexNumber);
                return true;
            }
            catch (Exception)
            {
                unlockCode = null;
                level = -1;
                return false;
            }
        }

        public string Decrypt(string hexToDecrypt)
        {
            _originalString = hexToDecrypt;

            // Validate
            if (string.IsNullOrEmpty(_originalString))
            {
                throw new InvalidOperationException("The string which needs to be decrypted cannot be null.");
            }

            if (_originalString.Length != DecryptionHexKeyLength)
            {
                throw new ArgumentOutOfRangeException("The string which needs to be decrypted must be exactly " + DecryptionHexKeyLength + " in length.");
            }

            // Translate hex to its equivalent binary value
            var buffer = HexStringToByteArray(_originalString);
            _originalString = Convert.ToBase64String(buffer, 0, buffer.Length);

            // Decrypt
            var des = new DESCryptoServiceProvider();
            var memStream = new MemoryStream(Convert.FromBase64String(_originalString));
            var cryptStream = new CryptoStream(memStream, des.CreateDecryptor(Bytes, Bytes), CryptoStreamMode.Read);
            var reader = new StreamReader(cryptStream);
            _cryptedString = reader.ReadToEnd();

            return _cryptedString;
        }

        private static byte[] HexStringToByteArray(String hexString)
        {
            byte[] b = new byte[hexString.Length / 2];

            for (int i = 0; i < hexString.Length; i += 2)
            {
                // Rip two characters (equiv of ONE byte) off the string and convert to decimal (byte)
                b[i / 2] = byte.Parse(hexString[i] + hexString[i + 1].ToString(), NumberStyles.HexNumber);
            }

            return b;
        }

        private static string ByteArrayToHexString(byte[] bytes, int length)
        {
            var result = new StringBuilder(length);
            
            for (int i = 0; i < length; i++)
            {
                result.Append(String.Format("{0:X2}", bytes[i]));
            }

            return result.ToString();
        }
    }

    public static class ActivationValidator
    {
        public static bool IsUnlockCodeValid(string registrationCode, string activationCode)
        {
            try
            {
                var crypto = new CryptoSharp();

                //Encrypt the registration
                var completeKey = crypto.Encrypt(registrationCode);

                //Splice together the key the way it should be -- with a new activation code -- and then decrypt it.
                var decryptedKey = crypto.Decrypt(completeKey.Substring(0, 40) + activationCode);

                //If these match, then return TRUE (CRC is valid)
                return activationCode == completeKey.Substring(40) && decryptedKey == registrationCode;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
