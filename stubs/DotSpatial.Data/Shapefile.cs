// Stand-in for DotSpatial.Data: a shapefile kept in memory (features with their geometry and a row of an
// attribute table) and saved as .shp/.shx/.dbf/.prj by NetTopologySuite's shapefile writer.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using DotSpatial.Projections;
using DotSpatial.Topology;
using NetTopologySuite.IO.Esri;
using NetTopologySuite.IO.Esri.Dbf.Fields;
using NetTopologySuite.IO.Esri.Shapefiles.Writers;
using NtsShapefile = NetTopologySuite.IO.Esri.Shapefile;

namespace DotSpatial.Data
{
    /// <summary>A feature of a shapefile: its geometry and its row of the shapefile's attribute table.</summary>
    public interface IFeature
    {
        DataRow DataRow { get; }
    }

    public class Feature : IFeature
    {
        internal Feature(IBasicGeometry geometry, DataRow dataRow)
        {
            Geometry = geometry;
            DataRow = dataRow;
        }

        internal IBasicGeometry Geometry { get; }

        public DataRow DataRow { get; }
    }

    public abstract class Shapefile
    {
        private readonly ShapeType _shapeType;
        private readonly List<Feature> _features = new List<Feature>();
        private readonly DataTable _dataTable = new DataTable();

        protected Shapefile(ShapeType shapeType) => _shapeType = shapeType;

        public string Filename { get; set; }

        public ProjectionInfo Projection { get; set; }

        /// <summary>Adds a feature with an empty attribute row; columns may be added to the row's table afterwards.</summary>
        public IFeature AddFeature(IBasicGeometry geometry)
        {
            DataRow row = _dataTable.NewRow();
            _dataTable.Rows.Add(row);
            var feature = new Feature(geometry, row);
            _features.Add(feature);
            return feature;
        }

        /// <summary>The bounding box is computed from the features by the writer when the file is saved.</summary>
        public void UpdateExtent()
        {
        }

        /// <summary>
        /// Writes the shapefile's .shp, .shx, .dbf and (with a projection) .prj. Column names are cut to the
        /// 10 characters a .dbf holds, with a number in place of the last characters where two would clash.
        /// </summary>
        public void SaveAs(string fileName, bool overwrite)
        {
            if (!overwrite && File.Exists(fileName)) throw new IOException("File already exists: " + fileName);
            Filename = fileName;

            var names = new List<string>();
            var fields = new List<DbfField>();
            foreach (DataColumn column in _dataTable.Columns)
            {
                string name = DbfName(column.ColumnName, names);
                names.Add(name);
                fields.Add(DbfField.Create(name, column.DataType));
            }

            var options = new ShapefileWriterOptions(_shapeType, fields.ToArray());
            if (Projection != null) options.Projection = Projection.ToEsriString();
            using (ShapefileWriter writer = NtsShapefile.OpenWrite(fileName, options))
            {
                foreach (Feature feature in _features)
                {
                    writer.Geometry = ((Topology.Geometry)feature.Geometry).Nts;
                    for (int i = 0; i < fields.Count; i++)
                    {
                        object value = feature.DataRow[i];
                        fields[i].Value = value == DBNull.Value ? null : value;
                    }
                    writer.Write();
                }
            }
        }

        private static string DbfName(string columnName, ICollection<string> taken)
        {
            string name = columnName.Length > 10 ? columnName.Substring(0, 10) : columnName;
            for (int i = 2; taken.Contains(name, StringComparer.OrdinalIgnoreCase); i++)
            {
                string suffix = i.ToString();
                name = name.Substring(0, Math.Min(name.Length, 10 - suffix.Length)) + suffix;
            }
            return name;
        }
    }

    public class PointShapefile : Shapefile
    {
        public PointShapefile() : base(ShapeType.Point)
        {
        }
    }

    public class MultiPointShapefile : Shapefile
    {
        public MultiPointShapefile() : base(ShapeType.MultiPoint)
        {
        }
    }

    public class LineShapefile : Shapefile
    {
        public LineShapefile() : base(ShapeType.PolyLine)
        {
        }
    }

    public class PolygonShapefile : Shapefile
    {
        public PolygonShapefile() : base(ShapeType.Polygon)
        {
        }
    }
}
