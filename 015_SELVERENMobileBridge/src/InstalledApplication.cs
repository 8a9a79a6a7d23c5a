/*
 * Describes an installed application by name and version, with value equality and XML
 * serialization. The validating constructor requires a version of four dot-separated numbers. Both
 * Serialize overloads check whether the serializer also implements IXmlSerializer. If it does,
 * they pass a namespace set that maps the empty prefix to a fixed namespace; otherwise they call
 * the plain Serialize. Equality and hashing use only Name and Version, so DisplayVersion never
 * affects comparisons.
 */
using System;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

using SELVEREN.Common.Serialization;

namespace SELVEREN.MobileBridge
{
    [Serializable]
    [XmlRoot(ElementName = "InstalledApplication", Namespace = "urn:example:deployment:installedapplication", IsNullable = false)]
    public class InstalledApplication
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor; properties stay null until they
        /// are set.
        /// </summary>
        public InstalledApplication()
        {
        }

        public InstalledApplication(string name, string version)
        {
            if (String.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException("name", "The application name cannot be empty.");
            }

            if (String.IsNullOrEmpty(version))
            {
                throw new ArgumentNullException("version", "The application version cannot be empty.");
            }

            // The empty check runs first, so the regex never receives null.
            if (!IsValidVersionString(version))
            {
                throw new InvalidOperationException("The specified version is not valid.");
            }

            Name = name;
            Version = version;
        }

        /// <summary>
        /// Public setters do not apply the constructor's validation, so a deserialized or
        /// property-set object can hold any version text.
        /// </summary>
        public string Name { get; set; }

        public string DisplayVersion { get; set; }

        public string Version { get; set; }

        public void Serialize(ISerializer<InstalledApplication> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }

            if (String.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // The `as` cast gives null for a serializer that only implements ISerializer, which
            // selects the plain branch.
            IXmlSerializer<InstalledApplication> xmlSerializer = serializer as IXmlSerializer<InstalledApplication>;

            if (xmlSerializer != null)
            {
                XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
                // An empty prefix declares the default namespace, so elements are written without
                // a prefix.
                namespaces.Add(String.Empty, "http://www.vendor.example/projects/projectinfo");
                xmlSerializer.Serialize(filePath, this, namespaces);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }

        /// <summary>
        /// Uses the same dispatch as the file-path overload but writes into the caller's stream.
        /// This method does not close that stream.
        /// </summary>
        public void Serialize(ISerializer<InstalledApplication> serializer, System.IO.Stream stream)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }

            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }

            IXmlSerializer<InstalledApplication> xmlSerializer = serializer as IXmlSerializer<InstalledApplication>;

            if (xmlSerializer != null)
            {
                XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
                namespaces.Add(String.Empty, "http://www.vendor.example/projects/projectinfo");
                xmlSerializer.Serialize(stream, this, namespaces);
            }
            else
            {
                serializer.Serialize(stream, this);
            }
        }

        public static bool IsValidVersionString(string versionString)
        {
            Regex regex = new Regex(@"^\d+\.\d+\.\d+\.\d+$", RegexOptions.Compiled);
            return regex.Match(versionString).Success;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj))
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // Compares exact types, so an instance of a derived type never equals an
            // InstalledApplication.
            if (obj.GetType() != typeof (InstalledApplication))
            {
                return false;
            }

            return Equals((InstalledApplication) obj);
        }

        public bool Equals(InstalledApplication other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Static object.Equals treats two null names, or two null versions, as equal.
            return Equals(other.Name, Name) && Equals(other.Version, Version);
        }

        /// <summary>Serves as a hash function for a particular type.</summary>
        /// <returns>A hash code for the current <see cref="T:System.Object"></see>.</returns>
        public override int GetHashCode()
        {
            // A null part contributes 0. For Name "A" and Version null the hash is hash("A")*397 ^
            // 0, which matches Equals because both use only Name and Version.
            return ((Name != null ? Name.GetHashCode() : 0)*397) ^ (Version != null ? Version.GetHashCode() : 0);
        }

        /// <summary>
        /// This resolves to static object.Equals, which returns true for two nulls, false for one
        /// null, and otherwise calls the virtual Equals.
        /// </summary>
        public static bool operator ==(InstalledApplication left, InstalledApplication right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(InstalledApplication left, InstalledApplication right)
        {
            return !Equals(left, right);
        }
    }
}
