using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace SELVEREN.Common.Data.Schema
{
    /// <summary>
    /// Stores the complete set of available schema updates.
    /// </summary>
    [Serializable]
    [XmlRootAttribute(ElementName = "SchemaUpdateList", Namespace = "http://www.sytador.com/sahara/schemaupdatelist", IsNullable = false)]
    public class SchemaUpdateList
    {
        /// <summary>
        /// The list of schema updates normally stored within a schema update list file.
        /// </summary>
        [XmlElement("SchemaUpdate")]
        public List<SchemaUpdate> SchemaUpdates { get; set; }

        /// <summary>
        /// Get the path of updates required to move a schema version up to the newest schema version.
        /// </summary>
        /// <param name="schemaVersion"></param>
        /// <returns></returns>
        public IList<SchemaUpdate> GetUpdatePath(SchemaVersion schemaVersion)
        {
            // Follows a chain in which each update's PostUpdateVersion becomes the next lookup
            // key. With updates 1→2 and 2→3, starting at 1 gives [1→2, 2→3], and starting at 3
            // gives an empty list. The updates must not form a cycle, or this loop never ends.
            var retVal = new List<SchemaUpdate>();
            var nextSchemaVersion = schemaVersion;
            SchemaUpdate schemaUpdate;
            while ((schemaUpdate = FindNextUpdate(nextSchemaVersion)) != null)
            {
                retVal.Add(schemaUpdate);
                nextSchemaVersion = schemaUpdate.PostUpdateVersion;
            }

            return retVal;
        }

        private SchemaUpdate FindNextUpdate(SchemaVersion schemaVersion)
        {
            // A null or empty SchemaUpdates list means no updates, not an error.
            if (SchemaUpdates != null && SchemaUpdates.Count > 0)
            {
                // When several updates share a PreUpdateVersion, the first in list order is used.
                return SchemaUpdates.FirstOrDefault(s => s.PreUpdateVersion == schemaVersion);
            }
            return null;
        }

        /// <summary>
        /// Initial serialization of the schema upgrade list.
        /// This is just here for generating the file itself, it is
        /// not called directly by the software normally.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="schemaUpdateList"></param>
        public static void Serialize(Stream stream, SchemaUpdateList schemaUpdateList)
        {
            var schemaUpdateSerializer = new XmlSerializer(typeof(SchemaUpdateList));
            var schemaUpdateNs = new XmlSerializerNamespaces();
            // The empty prefix makes this namespace the default. The root element's own namespace
            // gets the scu prefix.
            schemaUpdateNs.Add("", "http://www.sytador.com/sahara/schemaupdate");
            schemaUpdateNs.Add("scu", "http://www.sytador.com/sahara/schemaupdatelist");
            schemaUpdateNs.Add("scv", "http://www.sytador.com/sahara/schemaversion");
            schemaUpdateSerializer.Serialize(stream, schemaUpdateList, schemaUpdateNs);
        }

        public static SchemaUpdateList Deserialize(Stream stream)
        {
            // No namespace list is needed to read, because elements are matched by namespace URI,
            // not by prefix.
            var updateSerializer = new XmlSerializer(typeof(SchemaUpdateList));
            var updateList = (SchemaUpdateList)updateSerializer.Deserialize(stream);
            return updateList;
        }

    }
}
