/*
 * Extension methods that save a string list to an XML file and load it back.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using System.IO;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public static class ListSerializer
    {
        public static void Serialize(this IList<string> list, string filename)
        {
            // The old file is deleted first because File.OpenWrite does not truncate, and a
            // shorter new document would otherwise leave stale bytes at the end.
            if (File.Exists(filename))
            {
                File.Delete(filename);
            }

            var stringSerializer = new XmlSerializer(typeof(List<string>));

            using (var writer = File.OpenWrite(filename))
            {
                stringSerializer.Serialize(writer, list);
            }
        }

        public static void Deserialize(this List<string> list, string fileName)
        {
            var stringSerializer = new XmlSerializer(typeof(List<string>));

            using (var reader = File.OpenRead(fileName))
            using (var xmlReader = XmlReader.Create(reader, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
            {
                // The list is cleared only after the file parses, so a failed read leaves its
                // contents unchanged; DTDs are refused.
                var loadedList = (List<string>)stringSerializer.Deserialize(xmlReader);
                list.Clear();
                list.AddRange(loadedList);
            }
        }
    }
}
