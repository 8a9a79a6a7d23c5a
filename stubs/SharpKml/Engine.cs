// Stand-in for SharpKml (namespace SharpKml.Engine): a KML file (a root element saved as KML XML) and a KMZ
// archive (a zip holding doc.kml and the files it refers to, such as icons).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using SharpKml.Base;
using SharpKml.Dom;

namespace SharpKml.Engine
{
    public class KmlFile
    {
        private KmlFile(Element root) => Root = root;

        public Element Root { get; }

        /// <summary>Wraps root; unless duplicates is set, two objects with the same id are refused.</summary>
        public static KmlFile Create(Element root, bool duplicates)
        {
            if (!duplicates)
            {
                var ids = new HashSet<string>();
                foreach (string id in Ids(root))
                    if (!ids.Add(id)) throw new InvalidOperationException("Duplicate id: " + id);
            }
            return new KmlFile(root);
        }

        private static IEnumerable<string> Ids(Element element)
        {
            var children = new List<Element>();
            switch (element)
            {
                case Kml kml:
                    children.Add(kml.Feature);
                    break;
                case Container container:
                    children.AddRange(container.Features);
                    break;
            }
            if (element is Feature feature) children.AddRange(feature.Styles);
            if (element is KmlObject o && !string.IsNullOrEmpty(o.Id)) yield return o.Id;
            foreach (Element child in children.Where(c => c != null))
                foreach (string id in Ids(child))
                    yield return id;
        }

        /// <summary>Writes the KML XML (UTF-8) to the stream and leaves the stream open.</summary>
        public void Save(Stream stream) => Serializer.Save(Root, stream);
    }

    public class KmzFile
    {
        private const string DefaultKmlName = "doc.kml";
        private readonly List<KeyValuePair<string, byte[]>> _entries = new List<KeyValuePair<string, byte[]>>();

        private KmzFile()
        {
        }

        public static KmzFile Create(KmlFile kml)
        {
            var kmz = new KmzFile();
            using (var stream = new MemoryStream())
            {
                kml.Save(stream);
                kmz._entries.Add(new KeyValuePair<string, byte[]>(DefaultKmlName, stream.ToArray()));
            }
            return kmz;
        }

        /// <summary>Reads a whole KMZ archive from the stream.</summary>
        public static KmzFile Open(Stream stream)
        {
            var kmz = new KmzFile();
            using (var archive = new ZipArchive(stream, ZipArchiveMode.Read, true))
            {
                foreach (ZipArchiveEntry entry in archive.Entries)
                {
                    using (Stream input = entry.Open())
                    using (var copy = new MemoryStream())
                    {
                        input.CopyTo(copy);
                        kmz._entries.Add(new KeyValuePair<string, byte[]>(entry.FullName, copy.ToArray()));
                    }
                }
            }
            return kmz;
        }

        private static string Normalize(string path) => path.Replace('\\', '/').TrimStart('.', '/');

        /// <summary>Adds a file under a path relative to the archive's root.</summary>
        public void AddFile(string path, byte[] data)
        {
            string name = Normalize(path);
            if (_entries.Any(e => e.Key == name)) throw new ArgumentException("The archive already holds " + name);
            _entries.Add(new KeyValuePair<string, byte[]>(name, data));
        }

        /// <summary>The text of the archive's KML: doc.kml, else the first .kml entry; null if there is none.</summary>
        public string ReadKml()
        {
            var entry = _entries.FirstOrDefault(e => e.Key == DefaultKmlName);
            if (entry.Key == null) entry = _entries.FirstOrDefault(e => e.Key.EndsWith(".kml", StringComparison.OrdinalIgnoreCase));
            return entry.Key == null ? null : new StreamReader(new MemoryStream(entry.Value), Encoding.UTF8).ReadToEnd();
        }

        /// <summary>The bytes of the file at a relative path in the archive, or null.</summary>
        public byte[] ReadFile(string path)
        {
            string name = Normalize(path);
            return _entries.FirstOrDefault(e => e.Key == name).Value;
        }

        public void Save(string path)
        {
            using (FileStream file = File.Create(path))
            using (var archive = new ZipArchive(file, ZipArchiveMode.Create))
            {
                foreach (var pair in _entries)
                {
                    using (Stream output = archive.CreateEntry(pair.Key).Open())
                        output.Write(pair.Value, 0, pair.Value.Length);
                }
            }
        }
    }
}
