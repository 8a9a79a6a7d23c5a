/*
 * Stores a license of type T as an XML file at a fixed path. GetStoredLicense calls Sanitize with
 * the path on a new T, then deserializes the file with the base Serializer. It returns null when
 * the file is missing or an IO, XML or invalid-operation exception occurs. SaveLicense creates the
 * parent directory if needed and writes the file, using the license's own XML namespaces when it
 * provides any.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace SELVEREN.Common.Licensing
{
    public class LocalLicenseProvider<T> : LicenseProvider<T> where T : License, new()
    {
        private readonly string _licenseFilePath;

        public LocalLicenseProvider(string licenseFilePath, ILicenseCloud licenseCloud,
                                    IRegistrationProvider registrationProvider)
            : base(licenseCloud, registrationProvider)
        {
            // An empty path is rejected with ArgumentNullException as well, not only null.
            if (string.IsNullOrEmpty(licenseFilePath))
                throw new ArgumentNullException("licenseFilePath");

            _licenseFilePath = licenseFilePath;
        }

        /// <summary>
        /// Retrieves the locally stored license so that it can be validated.
        /// </summary>
        /// <returns></returns>
        public override T GetStoredLicense()
        {
            if (File.Exists(_licenseFilePath))
            {
                try
                {
                    var license = new T();
                    // Sanitize is called on a temporary instance, which is then dropped. The
                    // object returned is the one built by deserialization.
                    license.Sanitize(_licenseFilePath);

                    using (var fileStream = new StreamReader(_licenseFilePath))
                    {
                        return Serializer.Deserialize(fileStream);
                    }
                }
                catch (IOException)
                {
                    return null;
                }
                catch (XmlException)
                {
                    return null;
                }
                catch (InvalidOperationException)
                {
                    return null;
                }
            }

            return null;
        }

        public override void SaveLicense(T license)
        {
            var licenseDirectory = Path.GetDirectoryName(_licenseFilePath);

            // A bare file name has no directory part, so directory creation is skipped.
            if (!string.IsNullOrEmpty(licenseDirectory) && !Directory.Exists(licenseDirectory))
                Directory.CreateDirectory(licenseDirectory);

            var ns = license.GetXmlNamespaces();

            if (ns == null)
            {
                Serializer.Serialize(_licenseFilePath, license);
            }
            else
            {
                Serializer.Serialize(_licenseFilePath, license, ns);
            }
        }
    }
}
