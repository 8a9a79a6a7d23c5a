using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Serialization;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// The root namespace set here has to match the one Sanitize rewrites to and the one Serialize
    /// writes, or deserialization will not find the root element.
    /// </summary>
    [Serializable, XmlRoot("ProjectVersionInfo", Namespace = "http://www.vendor.example/schema/projectversioninfo", IsNullable = false)]
    public class ProjectVersionInfo
    {
        #region Properties (2)

        public SchemaVersion ProvisionedVersion { get; set; }

        public SchemaVersion ProjectVersion { get; set; }

        #endregion Properties

        #region Methods (5)

        /// <summary>
        /// Greedy pattern: it matches from the first xmlns=" to the last projectversioninfo" on a
        /// line, so every root namespace ending that way is replaced.
        /// </summary>
        private static string _rootNsRegex = "xmlns=\".*projectversioninfo\"";

        /// <summary>
        /// Determines whether the specified <see cref="ProjectVersionInfo">A</see> is equal to the
        /// specified <see cref="ProjectVersionInfo">B</see>.
        /// </summary>
        /// <param name="left"><see cref="ProjectVersionInfo"/>A to compare.</param>
        /// <param name="right"><see cref="ProjectVersionInfo"/>B to compare.</param>
        /// <returns><c>true</c> if A and B are equal; <c>false</c>otherwise.</returns>
        public static bool operator ==(ProjectVersionInfo left, ProjectVersionInfo right)
        {
            // Static object.Equals handles nulls and then calls the Equals(object) override, so
            // two nulls compare equal.
            return Equals(left, right);
        }

        /// <summary>
        /// Determines whether the specified <see cref="ProjectVersionInfo">A</see> is
        /// not equal to the specified <see cref="ProjectVersionInfo">B</see>.
        /// </summary>
        /// <param name="left"><see cref="ProjectVersionInfo"/>A to compare.</param>
        /// <param name="right"><see cref="ProjectVersionInfo"/>B to compare.</param>
        /// <returns><c>true</c> if A and B are not equal; <c>false</c>otherwise.</returns>
        public static bool operator !=(ProjectVersionInfo left, ProjectVersionInfo right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Rewrites the file in place so that the root element namespace matches the one XmlRoot
        /// expects; a null or empty path, or an empty file, is left as it is.
        /// </summary>
        public static void Sanitize(string filePath)
        {
            if(string.IsNullOrEmpty(filePath))
            {
                return;
            }

            string fileContents;
            using (var reader = new StreamReader(filePath))
            {
                fileContents = reader.ReadToEnd();
            }

            if(string.IsNullOrEmpty(fileContents))
            {
                return;
            }

            // fix any root element namespace issues that legacy perseus exports may have had
            var resultContents = Regex.Replace(fileContents, _rootNsRegex, "xmlns=\"http://www.vendor.example/schema/projectversioninfo\"", RegexOptions.IgnoreCase | RegexOptions.Multiline);
            // The file is written only when the pattern changed something, so files that are
            // already correct are not touched.
            if (resultContents != fileContents)
            {
                using (var writer = new StreamWriter(filePath, false))
                {
                    writer.Write(resultContents);
                }
            }
        }

        /// <summary>
        /// Gets the hash code of the <see cref="ProjectVersionInfo"/>.
        /// </summary>
        /// <returns>A <see cref="int"/> that is the hash code for this
        /// <see cref="ProjectVersionInfo"/>.</returns>
        public override int GetHashCode()
        {
            unchecked
            {
                // Multiplying by 397 keeps the result order-sensitive, so swapping ProjectVersion
                // and ProvisionedVersion normally gives a different hash; a null version counts as
                // 0.
                return ((ProjectVersion != null ? ProjectVersion.GetHashCode() : 0) * 397) ^ (ProvisionedVersion != null ? ProvisionedVersion.GetHashCode() : 0);
            }
        }

        /// <summary>
        /// Determines whether the specified <see cref="ProjectVersionInfo"/> is
        /// equal to this instance.
        /// </summary>
        /// <param name="other">The <see cref="ProjectVersionInfo"/> to compare with this instance.</param>
        /// <returns><c>true</c> if the two ProjectVersionInfos are equal; <c>false</c> otherwise.</returns>
        public bool Equals(ProjectVersionInfo other)
        {
            if (ReferenceEquals(null, other))
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            return Equals(other.ProjectVersion, ProjectVersion) && Equals(other.ProvisionedVersion, ProvisionedVersion);
        }

        /// <summary>
        /// Serializes the specified serializer.
        /// </summary>
        /// <param name="serializer">The serializer.</param>
        /// <param name="filePath">The file path.</param>
        /// <exception cref="ArgumentNullException">when serializer is null</exception>
        /// <exception cref="ArgumentNullException">when filePath is null or empty</exception>
        public void Serialize(ISerializer<ProjectVersionInfo> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }

            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // With an XML serializer, the namespace is registered with an empty prefix so it
            // becomes the default xmlns on the root instead of a prefixed alias.
            var xmlSerializer = serializer as IXmlSerializer<ProjectVersionInfo>;
            if (xmlSerializer != null)
            {
                var xmlSerializerNamespaces = new XmlSerializerNamespaces();
                xmlSerializerNamespaces.Add(string.Empty, "http://www.vendor.example/schema/projectversioninfo");

                xmlSerializer.Serialize(filePath, this, xmlSerializerNamespaces);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }

        /// <summary>
        /// Determines whether the specified <see cref="System.Object"/> is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="System.Object"/> to compare with this instance.</param>
        /// <returns>
        /// 	<c>true</c> if the specified <see cref="System.Object"/> is equal to this instance
        /// (only if typeof is equal); otherwise, <c>false</c>.
        /// </returns>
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

            // Exact type match: a subclass instance never equals a ProjectVersionInfo, which keeps
            // equality symmetric.
            if (obj.GetType() != typeof(ProjectVersionInfo))
            {
                return false;
            }

            return Equals((ProjectVersionInfo)obj);
        }

        #endregion Methods
    }
}
