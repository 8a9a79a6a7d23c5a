/*
 * Describes a project as a serializable record: creator, job number, last editor, location and
 * notes, added to the base id, name and dates. Sanitize fixes the root and base-class XML
 * namespaces of a descriptor file on disk so it matches this type's schema, and
 * RemoteProjectOrganizer runs it before deserializing such a file. Serialize writes the object
 * with fixed namespace prefixes when the serializer accepts them, and Save hands the object to a
 * project storage.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using SELVEREN.Common.Serialization;

namespace SELVEREN.Aspect.Projects
{
    [Serializable]
    [XmlRoot(ElementName = "ProjectInfo", Namespace = "http://www.fieldsoft.example/schema/aspect/projectinfo", IsNullable = false)]
    public class ProjectInfo : SynchableItemInfo
    {
        /// <summary>
        /// Matches case-insensitively from xmlns=" to the last projectinfo" on the same line, so an
        /// attribute such as xmlns="urn:old:ProjectInfo" is replaced by the canonical URI.
        /// </summary>
        private static string _rootNsRegex = "xmlns=\".*projectinfo\"";

        public ProjectInfo()
            : base()
        {
        }

        public ProjectInfo(Guid projectId)
            : base(projectId)
        {
        }

        public string CreatedBy { get; set; }

        public string JobNumber { get; set; }

        public string LastEditedBy { get; set; }

        public string Location { get; set; }

        public string Notes { get; set; }

        /// <summary>
        /// Gives the new project a random Id and stamps CreationDate with local time;
        /// LastEditedDate keeps its default value.
        /// </summary>
        public static ProjectInfo New()
        { 
            return new ProjectInfo(Guid.NewGuid ()) { CreationDate = DateTime.Now }; 
        }

        public static void Sanitize (string filePath)
        {
            string content;

            using (var sr = new StreamReader(filePath))
            {
                content = sr.ReadToEnd();
            }

            // An empty file is left as it is; otherwise the projectinfo namespace is fixed first,
            // then the base class's synchableiteminfo namespace through GetSanitizedContents.
            if (string.IsNullOrEmpty(content))
            {
                return;
            }

            var newContent = Regex.Replace(content, _rootNsRegex, "xmlns=\"http://www.fieldsoft.example/schema/aspect/projectinfo\"", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            newContent = GetSanitizedContents(newContent);

            // The file is rewritten only when a replacement changed something, so an already
            // canonical file is not touched; passing false makes the writer truncate instead of
            // append.
            if (newContent != content)
            {
                using (var sw = new StreamWriter(filePath, false))
                {
                    sw.Write(newContent);
                }
            }
        }

        public void Save(IProjectStorage projectStorage)
        {
            projectStorage.Update(this);
        }

        public void Serialize(ISerializer<ProjectInfo> serializer, string filePath)
        {
            if (serializer == null)
            {
                throw new ArgumentNullException("serializer");
            }

            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            // An XML-capable serializer is given the projectinfo namespace as the default and the
            // ssi prefix for base-class members; any other serializer writes with its own
            // defaults.
            var xmlSerializer = serializer as IXmlSerializer<ProjectInfo>;
            if (xmlSerializer != null)
            {
                var namespaces = new System.Xml.Serialization.XmlSerializerNamespaces();
                namespaces.Add (string.Empty, "http://www.fieldsoft.example/schema/aspect/projectinfo");
                namespaces.Add("ssi", "http://www.fieldsoft.example/schema/aspect/synchableiteminfo");
                xmlSerializer.Serialize(filePath, this, namespaces);
            }
            else
            {
                serializer.Serialize(filePath, this);
            }
        }
    }
}
