/*
 * Stores user preferences as XML: the license source, the measurement unit and the project data
 * path. Default supplies starting values. Serialize writes the file with the preferences namespace
 * as the unprefixed default. Sanitize patches an existing file on disk.
 */
using System;
using System.IO;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Serialization;
using System.Xml.Serialization;
using System.Text.RegularExpressions;

namespace SELVEREN.Aspect
{
    [Serializable]
    [XmlRoot(ElementName = "Preferences", Namespace = "http://schemas.fieldmaps.example/schema/aspect/preferences", IsNullable = false)]
    public class Preferences
    {
        #region Static Fields

        /// <summary>
        /// The pattern is greedy and does not cross a line break, so it matches from the first
        /// xmlns=" on a line to the last preferences" after it.
        /// </summary>
        private static string _rootNsRegex = @"xmlns="".*preferences""";

        #endregion Static Fields

        #region Public Properties

        public static Preferences Default
        {
            get
            {
                // Each get builds a new instance, so a caller can change it without affecting
                // later defaults.
                return new Preferences()
                {
                    MeasureUnit = MeasureUnit.Feet,
                    ProjectDataPath = Locations.DesktopProjects,
                    LicenseSource = LicenseSource.None,
                };
            }
        }

        public LicenseSource LicenseSource { get; set; }

        public MeasureUnit MeasureUnit { get; set; }

        public string ProjectDataPath { get; set; }

        #endregion Public Properties

        #region Public Methods and Operators

        public void Serialize(ISerializer<Preferences> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            var xmlSer = serializer as IXmlSerializer<Preferences>;
            if (xmlSer != null)
            {
                var xmlSerializerNamespaces = new XmlSerializerNamespaces();
                // Mapping the empty prefix to this namespace writes it as the default xmlns on the
                // root instead of under a generated prefix. Other serializers get no namespace
                // setup.
                xmlSerializerNamespaces.Add(string.Empty, "http://schemas.fieldmaps.example/schema/aspect/preferences");
                xmlSer.Serialize(filePath, this, xmlSerializerNamespaces);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }

        public static void Sanitize(string filePath)
        {
            string contents;
            // There is no guard on the path: a null path or a missing file throws from
            // StreamReader. An empty file is left as it is.
            using (var reader = new StreamReader(filePath))
            {
                contents = reader.ReadToEnd();
            }

            if (string.IsNullOrEmpty(contents))
            {
                return;
            }

            const string ns = "http://schemas.fieldmaps.example/schema/aspect/preferences";

            // Fix the xmlns so it is always there.
            var sanitized = Regex.Replace(contents, _rootNsRegex, @"xmlns=""" + ns + @"""",
                RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // Remove the 1.2 default path to the IntuiTrace Irrigation Mapping Software directory. The
            // 1.3 version uses different method for determining where to store project data and backups 
            // by default.
            sanitized = sanitized.Replace(Path.Combine(Locations.SharedDocuments,
                "IntuiTrace Irrigation Mapping Software"), string.Empty);

            // Besides the namespace fix, every occurrence of one fixed folder under
            // Locations.SharedDocuments is removed, so a ProjectDataPath equal to that folder ends
            // up empty. The file is rewritten only when something changed, so unchanged files keep
            // their timestamps.
            if (sanitized != contents)
            {
                using (var writer = new StreamWriter(filePath, false))
                {
                    writer.Write(sanitized);
                }
            }
        }

        #endregion Public Methods and Operators
    }
}
