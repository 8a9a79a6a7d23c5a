/*
 * Holds user preferences serialized as XML under fixed namespaces. Serialize writes the root
 * namespace as the default and uses collection and connection prefixes for the nested settings.
 * Sanitize rewrites an existing file in place: it replaces namespace values that end in the
 * expected words with the current ones and removes a fixed folder fragment.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml.Schema;
using System.Xml.Serialization;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Serialization;

namespace SELVEREN.Aspect {
    [Serializable]
    [XmlRoot(ElementName = "Preferences", Namespace = Namespaces.PREFERENCES, IsNullable = false)]
    public class Preferences {
        public MeasureUnit MeasureUnit {
            get; set;
        }
        public GeometryCollectionSettings GeometryCollectionSettings {
            get; set;
        }
        public GpsConnectionSettings GpsConnectionSettings {
            get; set;
        }
        public LicenseSource LicenseSource {
            get; set;
        }
        public string ProjectDataPath {
            get; set;
        }

        /// <summary>
        /// Each pattern matches a declaration whose value ends in the given word,
        /// case-insensitively, so any earlier namespace for the same element is recognised.
        /// </summary>
        private static String _rootNsRegex = "xmlns=\".*preferences\"";
        private static String _collectionNsRegex = "xmlns:collection=\".*geometrycollectionsettings\"";
        private static String _connectionNsRegex = "xmlns:connection=\".*gpsconnectionsettings\"";

        /// <summary>
        /// Returns a new instance on each call, with feet as the unit and the other two settings
        /// taken from their own defaults. License source and data path keep their type defaults.
        /// </summary>
        public static Preferences Default {
            get {
                return new Preferences() {
                    GeometryCollectionSettings = GeometryCollectionSettings.Default,
                    GpsConnectionSettings = GpsConnectionSettings.Default,
                    MeasureUnit = MeasureUnit.Feet
                };
            }
        }

        public void Serialize(ISerializer<Preferences> serializer, string filePath) {
            if(serializer == null) {
                throw new ArgumentNullException("serializer");
            }
            if(String.IsNullOrEmpty(filePath)) {
                throw new ArgumentNullException("filePath");
            }

            // Only an XML serializer can take prefix mappings, and these fix the prefixes to the
            // ones Sanitize looks for. Any other serializer gets the object alone.
            IXmlSerializer<Preferences> xmlSerializer = serializer as IXmlSerializer<Preferences>;
            if(xmlSerializer != null) {
                XmlSerializerNamespaces xmlSerializerNamespaces = new XmlSerializerNamespaces();
                xmlSerializerNamespaces.Add(String.Empty, Namespaces.PREFERENCES);
                xmlSerializerNamespaces.Add("collection", Namespaces.GEOMETRY_COLLECTION_SETTINGS);
                xmlSerializerNamespaces.Add("connection", Namespaces.GPS_CONNECTION_SETTINGS);

                xmlSerializer.Serialize(filePath, this, xmlSerializerNamespaces);
            } else {
                serializer.Serialize(filePath, this);
            }
        }

        public static void Sanitize(String filePath) {
            string text;
            using(StreamReader reader = new StreamReader(filePath)) {
                text = reader.ReadToEnd();
            }

            if(String.IsNullOrEmpty(text)) {
                return;
            }

            string newText = Regex.Replace(text, _rootNsRegex, "xmlns=\"" + Namespaces.PREFERENCES + "\"", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            newText = Regex.Replace(newText, _collectionNsRegex, "xmlns:collection=\"" + Namespaces.GEOMETRY_COLLECTION_SETTINGS + "\"", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            newText = Regex.Replace(newText, _connectionNsRegex, "xmlns:connection=\"" + Namespaces.GPS_CONNECTION_SETTINGS + "\"", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // Every occurrence of this fragment is removed, wherever it appears in the text.
            const string TO_REPLACE = "\\My Documents\\IntuiTrace Irrigation Mapping Software";
            newText = newText.Replace(TO_REPLACE, String.Empty);
            // Writes only when a replacement changed something, so a file that is already current
            // is not rewritten.
            if(!newText.Equals(text)) {
                using(StreamWriter writer = new StreamWriter(filePath, false)) {
                    writer.Write(newText);
                }
            }
        }
    }
}
