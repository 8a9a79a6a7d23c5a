// Stand-in for the FileGDB API's .NET wrapper (namespace Esri.FileGDB): a table of a file geodatabase and its
// rows, written and read as features of a GDAL layer (OSGeo.GDAL stand-in).
using System;
using System.Collections;
using System.Collections.Generic;
using OSGeo.OGR;

namespace Esri.FileGDB
{
    /// <summary>Whether a search hands out a new row object for each row (Unique) or reuses one (Recycle).</summary>
    public enum RowInstance
    {
        Recycle = 0,
        Unique = 1
    }

    public class Table : IDisposable
    {
        private Layer _layer;

        internal Table(Layer layer) => _layer = layer;

        private Layer Layer => _layer ?? throw new FileGDBException("The table is closed");

        // GDAL's driver writes a table from one process without a lock or a load-only mode: these do nothing.
        public void SetWriteLock()
        {
        }

        public void FreeWriteLock()
        {
        }

        public void LoadOnlyMode(bool value)
        {
        }

        public Row CreateRowObject() => new Row(new Feature(Layer.GetLayerDefn()));

        public void Insert(Row row)
        {
            try
            {
                Layer.CreateFeature(row.Feature);
            }
            catch (ApplicationException e)
            {
                throw new FileGDBException("Cannot insert the row: " + e.Message, e);
            }
        }

        /// <summary>The rows matching the where clause (all fields are read whatever subfields names).</summary>
        public RowCollection Search(string subfields, string whereClause, RowInstance rowInstance)
        {
            Layer.SetAttributeFilter(whereClause == "1=1" ? null : whereClause);
            Layer.ResetReading();
            return new RowCollection(Layer);
        }

        public void Close() => _layer = null;

        public void Dispose() => Close();
    }

    public class RowCollection : IEnumerable<Row>, IDisposable
    {
        private Layer _layer;

        internal RowCollection(Layer layer) => _layer = layer;

        public IEnumerator<Row> GetEnumerator()
        {
            Feature feature;
            while (_layer != null && (feature = _layer.GetNextFeature()) != null)
                yield return new Row(feature);
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public void Dispose() => _layer = null;
    }

    public class Row : IDisposable
    {
        internal Row(Feature feature) => Feature = feature;

        internal Feature Feature { get; private set; }

        private int Index(string name)
        {
            int index = Feature.GetFieldIndex(name);
            if (index < 0) throw new FileGDBException("The field was not found: " + name);
            return index;
        }

        public void SetString(string name, string value) => Feature.SetField(Index(name), value);

        public void SetInteger(string name, int value) => Feature.SetField(Index(name), value);

        public void SetDouble(string name, double value) => Feature.SetField(Index(name), value);

        public void SetDate(string name, DateTime value) =>
            Feature.SetField(Index(name), value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, 0);

        public void SetGeometry(ShapeBuffer shapeBuffer)
        {
            try
            {
                Feature.SetGeometryDirectly(Ogr.CreateGeometryFromEsriJson(shapeBuffer.ToEsriJson()));
            }
            catch (ApplicationException e)
            {
                throw new FileGDBException("Invalid geometry: " + e.Message, e);
            }
        }

        public void Dispose()
        {
            Feature?.Dispose();
            Feature = null;
        }
    }
}
