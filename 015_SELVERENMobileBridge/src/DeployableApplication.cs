/*
 * Describes one installable mobile application and reads or writes that description as an XML
 * file. Deserialize loads the file and then sets the Cab's DirectoryPath to the folder the file
 * sits in. GetApplicationInstallList orders what is to be installed: prerequisite cabs first, then
 * the application cab, then custom actions. DisplayName, DisplayNameWithVersion and Prerequisites
 * are marked XmlIgnore, so they are never written to or read from the XML.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using SELVEREN.MobileBridge.Types;

namespace SELVEREN.MobileBridge
{
    [Serializable]
    [XmlRoot(ElementName = "DeployableApplication", Namespace = "urn:examplevendor:datalink:deployableapplication", IsNullable = false)]
    public class DeployableApplication
    {
        public string Name { get; set; }

        [XmlIgnore]
        public string DisplayName { get { return Cab != null ? Cab.DisplayName : string.Empty; } }

        [XmlIgnore]
        public string DisplayNameWithVersion
        {
            // Joins the cab's display name and DisplayVersion with one space, so "Viewer" and
            // "2.1" give "Viewer 2.1". Without a Cab the result is an empty string rather than
            // null.
            get { return Cab != null ? string.Format("{0} {1}", Cab.DisplayName, DisplayVersion) : string.Empty; }
        }

        public string DisplayVersion { get; set; }

        public string Version { get; set; }

        public string Description { get; set; }

        public SmartDeviceCab Cab { get; set; }

        public bool RequiresNetCf { get; set; }

        public bool RequiresSqlCe { get; set; }

        public bool RequiresArcGisRuntime { get; set; }

        public bool HasCustomAction { get; set; }

        public List<CustomAction> CustomActions { get; set; }

        /// <summary>
        /// XmlSerializer cannot handle an interface-typed collection, so without XmlIgnore the
        /// serializer for this type could not be built.
        /// </summary>
        [XmlIgnore]
        public IList<SmartDeviceCab> Prerequisites { get; set; }

        /// <summary>
        /// Prerequisites come first, then the main cab, then the custom actions. Everything is
        /// typed as object so the mixed types can share one list. Custom actions are added only
        /// when HasCustomAction is set, whatever CustomActions holds.
        /// </summary>
        public IList<object> GetApplicationInstallList()
        {
            var applications = new List<object>();
            if (Prerequisites != null)
                applications.AddRange(Prerequisites);

            if (Cab != null)
                applications.Add(Cab);

            if (HasCustomAction)
                applications.AddRange(CustomActions);

            return applications;
        }

        public static void Serialize(DeployableApplication deployableApplication, string outputFile)
        {
            // FileMode.Create replaces any existing file at outputFile.
            using (var serializationStream = new FileStream(outputFile, FileMode.Create))
            {
                var serializer = new XmlSerializer(typeof(DeployableApplication));
                // Maps the default namespace and the sdc and sdf prefixes, so nested cab and
                // custom action elements are written with those prefixes.
                var xmlNamespaces = new XmlSerializerNamespaces();
                xmlNamespaces.Add("", "urn:examplevendor:datalink:deployableapplication");
                xmlNamespaces.Add("sdc", "urn:examplevendor:datalink:smartdevicecab");
                xmlNamespaces.Add("sdf", "urn:examplevendor:datalink:CustomAction");
                serializer.Serialize(serializationStream, deployableApplication, xmlNamespaces);
            }
        }

        public static DeployableApplication Deserialize(string inputFile)
        {
            DeployableApplication deployableApplication;
            using (var deserializationStream = new FileStream(inputFile, FileMode.Open, FileAccess.Read))
            {
                var deserializer = new XmlSerializer(typeof(DeployableApplication));
                // DTD content is skipped and no external resources are resolved while reading.
                var readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null };
                using (var xmlReader = XmlReader.Create(deserializationStream, readerSettings))
                {
                    deployableApplication = (DeployableApplication)deserializer.Deserialize(xmlReader);
                }
                // The Cab's DirectoryPath becomes the folder holding the descriptor, e.g.
                // C:\apps\viewer\app.xml gives C:\apps\viewer.
                deployableApplication.Cab.DirectoryPath = Path.GetDirectoryName(inputFile);
            }

            return deployableApplication;
        }
    }
}
