/*
 * Holds project metadata on top of the shared synchable fields and moves it to and from XML under
 * a fixed project-info namespace. Sanitize rewrites an existing file so that both the project-info
 * and the synchable-item namespace declarations point at the current URIs. Serialize writes new
 * files with those same namespaces, so files from either path agree.
 */
using System.Text.RegularExpressions;

namespace SELVEREN.Aspect.Projects
{
    using System;
    using System.Xml.Serialization;
    using Common.Serialization;

    [Serializable]
    [XmlRoot(ElementName = "ProjectInfo", Namespace = "http://www.fieldschema.example/schema/aspect/projectinfo", IsNullable = false)]
    public class ProjectInfo : SynchableItemInfo
    {
        #region Constructors
        public ProjectInfo()
        { }

        public ProjectInfo(Guid projectId)
            : base(projectId)
        { }
        #endregion

        #region Properties
        public string CreatedBy { get; set; }

        public string JobNumber { get; set; }

        public string LastEditedBy { get; set; }

        public string Location { get; set; }

        public string Notes { get; set; }
        #endregion

        #region Methods
        public static ProjectInfo New()
        {
            // Uses a fresh random id; CreationDate uses local time, not UTC.
            return new ProjectInfo(Guid.NewGuid()) { CreationDate = DateTime.Now };
        }

        public static void Sanitize(string filePath)
        {
            string contents;

            using (var reader = new System.IO.StreamReader(filePath))
            {
                contents = reader.ReadToEnd();
            }

            // An empty file is left untouched rather than rewritten.
            if(String.IsNullOrEmpty(contents))
            { return; }

            // The pattern is greedy and case-insensitive within one line: for xmlns="a"
            // xmlns:b="c/projectinfo" on a single line, the match runs from the first xmlns=" to
            // the quote after projectinfo, so one declaration replaces both attributes.
            var newNs = Regex.Replace(contents, _rootNsRegex, "xmlns=\"http://www.fieldschema.example/schema/aspect/projectinfo\"", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            newNs = GetSanitizedContents(newNs);

            // Writing only when something changed leaves an already-current file, and its
            // timestamp, as they were.
            if(newNs.Equals(contents))
            { return; }
            
            using (var writer = new System.IO.StreamWriter(filePath, false))
            {
                writer.Write(newNs);
            }
        }

        public void Save(IProjectStorage projectStorage)
        {
            projectStorage.Update(this);
        }

        public void Serialize(ISerializer<ProjectInfo> serializer, string filePath)
        {
            if (serializer == null) { throw new ArgumentNullException("serializer"); }
            if (String.IsNullOrEmpty(filePath)) { throw new ArgumentNullException("filePath"); }

            // An XML serializer gets explicit prefixes: the project namespace becomes the default
            // and ssi maps the base-class namespace; any other serializer writes with its own
            // defaults.
            var xmlSerializer = serializer as IXmlSerializer<ProjectInfo>;
            if(xmlSerializer != null)
            {
                var nslist = new XmlSerializerNamespaces();
                nslist.Add(String.Empty, "http://www.fieldschema.example/schema/aspect/projectinfo");
                nslist.Add("ssi", "http://www.fieldschema.example/schema/aspect/synchableiteminfo");

                xmlSerializer.Serialize(filePath, this, nslist);
                return;
            }

            serializer.Serialize(filePath, this);
        }
        #endregion

        private static string _rootNsRegex = "xmlns=\".*projectinfo\"";
    }
}
