using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace SELVEREN.Aspect.Desktop.Licensing
{
    /// <summary>
    /// Builds this computer's 12-character registration code, formatted like "ABCD-EF01-2345", from
    /// the machine's own identifier combined with an application salt, as the handheld's generator
    /// does from the device's unique id. The same machine and salt always give the same code.
    /// </summary>
    public class DesktopIdGenerator
    {
        private const int IdLength = 12;
        private const string MachineGuidKey = @"SOFTWARE\Microsoft\Cryptography";
        private const string MachineIdFile = "/etc/machine-id";

        public string GetUniqueId(string salt)
        {
            byte[] hash;
            using (var sha = SHA1.Create())
            {
                hash = sha.ComputeHash(new UnicodeEncoding().GetBytes(ReadMachineIdentity() + (salt ?? string.Empty)));
            }

            // The last six bytes of the hash give the twelve hex digits, grouped by four.
            string id = BitConverter.ToString(hash).Replace("-", string.Empty);
            id = id.Substring(id.Length - IdLength, IdLength);
            return id.Insert(8, "-").Insert(4, "-");
        }

        /// <summary>
        /// The identifier Windows gives the installation, else the one the system keeps in
        /// /etc/machine-id, else the computer's name.
        /// </summary>
        private static string ReadMachineIdentity()
        {
            try
            {
                using (var key = Registry.LocalMachine.OpenSubKey(MachineGuidKey))
                {
                    var machineGuid = key == null ? null : key.GetValue("MachineGuid") as string;
                    if (!string.IsNullOrEmpty(machineGuid))
                    {
                        return machineGuid;
                    }
                }
            }
            catch (System.Security.SecurityException)
            {
            }

            if (File.Exists(MachineIdFile))
            {
                var machineId = File.ReadAllText(MachineIdFile).Trim();
                if (machineId.Length > 0)
                {
                    return machineId;
                }
            }

            return Environment.MachineName;
        }
    }
}
