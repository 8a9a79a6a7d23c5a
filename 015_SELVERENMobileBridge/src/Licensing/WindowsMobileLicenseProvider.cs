/*
 * Keeps a license of type T as a file on a connected Windows Mobile device, using the base
 * LicenseProvider's Serializer. GetStoredLicense reads the file and lets a fresh T sanitize the
 * text. If sanitizing changed it, the text is written back, and the file is then reopened and
 * deserialized. A missing device or file, and any IOException, XmlException or
 * InvalidOperationException, all produce null, so callers cannot tell an absent license from an
 * unreadable one. SaveLicense creates the parent folder on the device when needed, then replaces
 * the file.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

using SELVEREN.Common.Licensing;
using SELVEREN.Common.Serialization;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.Licensing
{
    public class WindowsMobileLicenseProvider<T> : LicenseProvider<T>
        where T : License, new()
    {
        private readonly JSRapi _jsRapi;
        private readonly string _licenseFilePath;
        private readonly IWindowsMobileDevice _windowsMobileDevice;

        public WindowsMobileLicenseProvider(ILicenseCloud licenseCloud,
                                            IRegistrationProvider registrationProvider,
                                            string licenseFilePath,
                                            IWindowsMobileDevice windowsMobileDevice,
                                            JSRapi jsRapi) : base(licenseCloud, registrationProvider)
        {
            // Arguments are checked in this order: device, RAPI object, path. An empty path throws
            // ArgumentNullException, just as null does.
            if (windowsMobileDevice == null)
            {
                throw new ArgumentNullException("windowsMobileDevice");
            }

            if (jsRapi == null)
            {
                throw new ArgumentNullException("jsRapi");
            }

            if (String.IsNullOrEmpty(licenseFilePath))
            {
                throw new ArgumentNullException("licenseFilePath");
            }

            _windowsMobileDevice = windowsMobileDevice;
            _jsRapi = jsRapi;
            _licenseFilePath = licenseFilePath;
        }

        public override T GetStoredLicense()
        {
            // Checked on every call, because the device can disconnect between calls.
            if (!_windowsMobileDevice.DeviceAvailable)
            {
                return null;
            }

            if (!_windowsMobileDevice.FileSystem.File.Exists(_licenseFilePath))
            {
                return null;
            }

            try
            {
                string contents;

                // The file is opened up to three times: once to read, once to rewrite if
                // sanitizing changed it, and once to deserialize. Each stream is closed before the
                // next open.
                using (Stream stream = _windowsMobileDevice.FileSystem.File.Open(_licenseFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                {
                    using (StreamReader streamReader = new StreamReader(stream))
                    {
                        contents = streamReader.ReadToEnd();
                    }
                }

                // This instance is only used to run SanitizeContents; the new() constraint is what
                // lets it be created here.
                T target = new T();

                string sanitized = target.SanitizeContents(contents);

                // The write-back happens only when sanitizing changed the text, so an already
                // clean file is never written.
                if (sanitized != contents)
                {
                    using (Stream stream = _windowsMobileDevice.FileSystem.File.Open(_licenseFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                    {
                        using (StreamWriter streamWriter = new StreamWriter(stream))
                        {
                            streamWriter.Write(sanitized);
                        }
                    }
                }

                // Deserializes from the file on the device rather than from the sanitized string,
                // so it parses what was just written back.
                using (Stream stream = _windowsMobileDevice.FileSystem.File.Open(_licenseFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                {
                    return Serializer.Deserialize(stream);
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

        public override void SaveLicense(T license)
        {
            // Returns without saving or raising an error when no device is connected.
            if (!_windowsMobileDevice.DeviceAvailable)
            {
                return;
            }

            // Holds the directory part of the license path, despite its name. For
            // "\Data\app\license.xml" it is "\Data\app". For a bare file name it is empty, and no
            // folder is created.
            string licenseFilePath = Path.GetDirectoryName(_licenseFilePath);

            if (!String.IsNullOrEmpty(licenseFilePath) && !_windowsMobileDevice.FileSystem.Directory.Exists(licenseFilePath))
            {
                _windowsMobileDevice.FileSystem.Directory.CreateDirectory(licenseFilePath, true);
            }

            // FileMode.Create replaces any existing file, so no old content survives.
            using (Stream stream = _windowsMobileDevice.FileSystem.File.Open(_licenseFilePath, FileMode.Create, FileAccess.ReadWrite))
            {
                // A license that returns null namespaces is written with the serializer's default
                // namespace handling.
                XmlSerializerNamespaces namespaces = license.GetXmlNamespaces();
                if (namespaces == null)
                {
                    Serializer.Serialize(stream, license);
                }
                else
                {
                    Serializer.Serialize(stream, license, namespaces);
                }
            }
        }
    }
}
