// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.DatabaseServices): a drawing held in
// memory, its objects reached through object ids; saved and read in this stand-in's own XML form (not DWG).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode
    {
        ForRead = 0,
        ForWrite = 1,
        ForNotify = 2
    }

    public enum DwgVersion
    {
        Current
    }

    /// <summary>The id of an object in a drawing.</summary>
    public struct ObjectId
    {
        private readonly Database _database;
        private readonly int _index;

        internal ObjectId(Database database, int index)
        {
            _database = database;
            _index = index;
        }

        public static ObjectId Null => new ObjectId();

        public bool IsNull => _database == null;

        /// <summary>
        /// The mode is ignored here: each call returns the same held object, with no lock and no
        /// close needed, unlike AutoCAD, which tracks open objects.
        /// </summary>
        public DBObject Open(OpenMode mode)
        {
            if (_database == null) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            return _database.GetObject(_index);
        }
    }

    public class Database : IDisposable
    {
        private const string FormatName = "drawing-stand-in";
        private readonly List<DBObject> _objects = new List<DBObject>();

        /// <summary>With buildDefaultDrawing, the drawing gets layer "0" and its model space at once; otherwise ReadDwgFile fills it.</summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            // The noDocument flag is ignored, and the default drawing holds only layer 0 and model
            // space, while AutoCAD's default drawing also has paper space and its other tables and
            // default records.
            if (buildDefaultDrawing) BuildDefault();
        }

        public string Filename { get; private set; } = string.Empty;

        public ObjectId LayerTableId { get; private set; }

        public ObjectId BlockTableId { get; private set; }

        public ObjectId NamedObjectsDictionaryId { get; private set; }

        /// <summary>Drawings of this stand-in carry no geographic location object.</summary>
        public ObjectId GeoDataObject => ObjectId.Null;

        internal ObjectId Add(DBObject o)
        {
            _objects.Add(o);
            o.Database = this;
            o.ObjectId = new ObjectId(this, _objects.Count - 1);
            return o.ObjectId;
        }

        internal DBObject GetObject(int index) => _objects[index];

        private void BuildDefault()
        {
            LayerTableId = Add(new LayerTable());
            var blockTable = new BlockTable();
            BlockTableId = Add(blockTable);
            NamedObjectsDictionaryId = Add(new DBDictionary());
            var layer0 = new LayerTableRecord { Name = "0" };
            ((LayerTable)LayerTableId.Open(OpenMode.ForWrite)).Add(layer0);
            blockTable.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
        }

        private ModelSpaceAccess Tables() => new ModelSpaceAccess(this);

        private struct ModelSpaceAccess
        {
            internal ModelSpaceAccess(Database database)
            {
                Layers = (LayerTable)database.LayerTableId.Open(OpenMode.ForRead);
                var blockTable = (BlockTable)database.BlockTableId.Open(OpenMode.ForRead);
                ModelSpace = (BlockTableRecord)blockTable[BlockTableRecord.ModelSpace].Open(OpenMode.ForRead);
                Dictionary = (DBDictionary)database.NamedObjectsDictionaryId.Open(OpenMode.ForRead);
            }

            internal LayerTable Layers { get; }

            internal BlockTableRecord ModelSpace { get; }

            internal DBDictionary Dictionary { get; }
        }

        /// <summary>Reads a drawing saved by this stand-in into this (empty) database.</summary>
        public void ReadDwgFile(string fileName, FileShare mode, bool allowCPConversion, string password)
        {
            // The share mode, code page flag and password are ignored here, unlike AutoCAD, which
            // uses the password to open an encrypted drawing.
            if (!File.Exists(fileName)) throw new Runtime.Exception(ErrorStatus.FileNotFound, "File not found: " + fileName);
            XElement root;
            try
            {
                root = XElement.Load(fileName);
            }
            catch (System.Xml.XmlException e)
            {
                throw new Runtime.Exception(ErrorStatus.BadDwgFile, "Not a drawing: " + e.Message);
            }
            if (root.Name.LocalName != FormatName) throw new Runtime.Exception(ErrorStatus.BadDwgFile, "Not a drawing: " + fileName);

            _objects.Clear();
            BuildDefault();
            ModelSpaceAccess tables = Tables();
            foreach (XElement layer in root.Elements("layer"))
            {
                string name = (string)layer.Attribute("name");
                if (name != "0") tables.Layers.Add(new LayerTableRecord { Name = name });
            }
            foreach (XElement entity in root.Elements("entity"))
                tables.ModelSpace.AppendEntity(Entity.Read(entity));
            foreach (XElement record in root.Elements("xrecord"))
            {
                var values = record.Elements("value").Select(v => new TypedValue((short)(int)v.Attribute("code"), v.Value));
                tables.Dictionary.SetAt((string)record.Attribute("key"), new Xrecord { Data = new ResultBuffer(values.ToArray()) });
            }
            Filename = fileName;
        }

        /// <summary>Saves the drawing to the file it was read from or last saved to.</summary>
        public void Save()
        {
            if (string.IsNullOrEmpty(Filename)) throw new Runtime.Exception(ErrorStatus.NoFileName);
            SaveAs(Filename, DwgVersion.Current);
        }

        public void SaveAs(string fileName, DwgVersion version)
        {
            ModelSpaceAccess tables = Tables();
            var root = new XElement(FormatName,
                tables.Layers.Cast<ObjectId>().Select(id => new XElement("layer", new XAttribute("name", ((LayerTableRecord)id.Open(OpenMode.ForRead)).Name))),
                tables.ModelSpace.Cast<ObjectId>().Select(id => ((Entity)id.Open(OpenMode.ForRead)).Write()),
                tables.Dictionary.Entries.Select(entry => entry.Value.Open(OpenMode.ForRead) is Xrecord record
                    ? new XElement("xrecord", new XAttribute("key", entry.Key),
                        record.Data?.Values.Select(v => new XElement("value", new XAttribute("code", v.TypeCode), Convert.ToString(v.Value, CultureInfo.InvariantCulture))))
                    : null));
            // The version is ignored: the file is always this XML form, where AutoCAD writes a DWG
            // of the given version.
            root.Save(fileName);
            Filename = fileName;
        }

        public void Dispose()
        {
            if (HostApplicationServices.WorkingDatabase == this) HostApplicationServices.WorkingDatabase = null;
        }
    }
}
