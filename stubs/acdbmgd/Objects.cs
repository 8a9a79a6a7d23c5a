// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.DatabaseServices): the drawing's objects:
// layer and block tables, the named objects dictionary, extension records and their typed values.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>An object of a drawing, or one made apart from it (such as an exploded piece). Dispose closes it.</summary>
    public abstract class DBObject : IDisposable
    {
        public ObjectId ObjectId { get; internal set; }

        internal Database Database { get; set; }

        public void Dispose()
        {
        }
    }

    /// <summary>A table or block: its members' ids, added through the database that holds it.</summary>
    public abstract class IdCollection : DBObject, IEnumerable
    {
        private readonly List<ObjectId> _ids = new List<ObjectId>();

        internal ObjectId AddMember(DBObject member)
        {
            Database database = Database ?? throw new InvalidOperationException("The table is not in a drawing");
            ObjectId id = database.Add(member);
            _ids.Add(id);
            return id;
        }

        public IEnumerator GetEnumerator() => _ids.GetEnumerator();
    }

    public class LayerTableRecord : DBObject
    {
        public string Name { get; set; }
    }

    public class LayerTable : IdCollection
    {
        public ObjectId Add(LayerTableRecord record) => AddMember(record);
    }

    public class BlockTableRecord : IdCollection
    {
        public const string ModelSpace = "*Model_Space";

        public string Name { get; set; }

        public ObjectId AppendEntity(Entity entity) => AddMember(entity);
    }

    public class BlockTable : IdCollection
    {
        public ObjectId Add(BlockTableRecord record) => AddMember(record);

        public ObjectId this[string key]
        {
            get
            {
                foreach (ObjectId id in this)
                    if (((BlockTableRecord)id.Open(OpenMode.ForRead)).Name == key) return id;
                throw new Runtime.Exception(ErrorStatus.KeyNotFound, "No block " + key);
            }
        }
    }

    public class DBDictionary : DBObject
    {
        private readonly Dictionary<string, ObjectId> _entries = new Dictionary<string, ObjectId>();

        internal IEnumerable<KeyValuePair<string, ObjectId>> Entries => _entries;

        public ObjectId GetAt(string entryName)
        {
            if (!_entries.TryGetValue(entryName, out ObjectId id)) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "No entry " + entryName);
            return id;
        }

        public ObjectId SetAt(string searchKey, DBObject newValue)
        {
            Database database = Database ?? throw new InvalidOperationException("The dictionary is not in a drawing");
            ObjectId id = database.Add(newValue);
            _entries[searchKey] = id;
            return id;
        }
    }

    public struct TypedValue
    {
        public TypedValue(short typeCode, object value)
        {
            TypeCode = typeCode;
            Value = value;
        }

        public short TypeCode { get; }

        public object Value { get; }

        public override string ToString() => "(" + TypeCode + "," + Value + ")";
    }

    /// <summary>A list of typed values; its text is each value's text in parentheses, as "((1,text))".</summary>
    public class ResultBuffer : IDisposable
    {
        public ResultBuffer(params TypedValue[] values) => Values = values.ToList();

        internal List<TypedValue> Values { get; }

        public override string ToString() => "(" + string.Join(",", Values) + ")";

        public void Dispose()
        {
        }
    }

    /// <summary>An extension record: a result buffer of data kept in a dictionary.</summary>
    public class Xrecord : DBObject
    {
        public ResultBuffer Data { get; set; }
    }

    /// <summary>A drawing's geographic location object.</summary>
    public class GeoLocationData : DBObject
    {
        public void CopyFrom(DBObject source)
        {
        }
    }

    public class DBObjectCollection : IEnumerable
    {
        private readonly List<DBObject> _objects = new List<DBObject>();

        public int Count => _objects.Count;

        public int Add(DBObject value)
        {
            _objects.Add(value);
            return _objects.Count - 1;
        }

        public IEnumerator GetEnumerator() => _objects.GetEnumerator();
    }
}
