// Stand-in for the FileGDB API's .NET wrapper (namespace Esri.FileGDB): a file geodatabase, created, opened and
// written through GDAL's OpenFileGDB driver (OSGeo.GDAL stand-in). Tables are made from the geodatabase XML
// definition of a feature class or table (its name, fields, geometry type and spatial reference).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using OSGeo.OGR;

namespace Esri.FileGDB
{
    public class FileGDBException : Exception
    {
        public FileGDBException(string message) : base(message)
        {
        }

        public FileGDBException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }

    public class Geodatabase : IDisposable
    {
        private DataSource _dataSource;

        private Geodatabase(DataSource dataSource) => _dataSource = dataSource;

        private static Driver Driver()
        {
            OSGeo.GDAL.Gdal.AllRegister();
            return Ogr.GetDriverByName("OpenFileGDB");
        }

        /// <summary>Creates a new, empty geodatabase (a .gdb folder); fails if the path already exists.</summary>
        public static Geodatabase Create(string path)
        {
            if (Directory.Exists(path) || File.Exists(path)) throw new FileGDBException("The geodatabase already exists: " + path);
            try
            {
                return new Geodatabase(Driver().CreateDataSource(path, null));
            }
            catch (ApplicationException e)
            {
                throw new FileGDBException("Cannot create the geodatabase " + path + ": " + e.Message, e);
            }
        }

        public static Geodatabase Open(string path)
        {
            if (!Directory.Exists(path)) throw new FileGDBException("Cannot find the geodatabase " + path);
            try
            {
                Driver();
                return new Geodatabase(Ogr.Open(path, 1));
            }
            catch (ApplicationException e)
            {
                throw new FileGDBException("Cannot open the geodatabase " + path + ": " + e.Message, e);
            }
        }

        public static void Delete(string path)
        {
            if (!Directory.Exists(path)) throw new FileGDBException("Cannot find the geodatabase " + path);
            Directory.Delete(path, true);
        }

        private DataSource DataSource => _dataSource ?? throw new FileGDBException("The geodatabase is closed");

        /// <summary>Creates a table (or feature class) from its geodatabase XML definition.</summary>
        public Table CreateTable(string tableDefinition)
        {
            XElement definition;
            try
            {
                definition = XElement.Parse(tableDefinition);
            }
            catch (System.Xml.XmlException e)
            {
                throw new FileGDBException("Invalid table definition: " + e.Message, e);
            }

            string name = Value(definition, "Name");
            if (string.IsNullOrEmpty(name)) throw new FileGDBException("The table definition has no name");
            if (DataSource.GetLayerByName(name) != null) throw new FileGDBException("The table already exists: " + name);

            XElement[] fields = definition.Elements().Where(e => e.Name.LocalName == "Fields")
                .Elements().Where(e => e.Name.LocalName == "FieldArray").Elements().ToArray();
            XElement shapeField = fields.FirstOrDefault(f => Value(f, "Type") == "esriFieldTypeGeometry");
            XElement geometryDef = shapeField?.Elements().FirstOrDefault(e => e.Name.LocalName == "GeometryDef");
            // Only the geometry type is read from GeometryDef and HasZ is ignored, so a feature
            // class defined with Z values is created two-dimensional in this stub, unlike the
            // FileGDB API, which creates it with Z values.
            wkbGeometryType geometryType = geometryDef == null ? wkbGeometryType.wkbNone : GeometryType(Value(geometryDef, "GeometryType"));

            var options = new System.Collections.Generic.List<string>();
            string oidName = fields.Where(f => Value(f, "Type") == "esriFieldTypeOID").Select(f => Value(f, "Name")).FirstOrDefault();
            if (oidName != null) options.Add("FID=" + oidName);
            if (shapeField != null) options.Add("GEOMETRY_NAME=" + Value(shapeField, "Name"));
            string alias = Value(definition, "AliasName");
            if (!string.IsNullOrEmpty(alias)) options.Add("LAYER_ALIAS=" + alias);

            try
            {
                using (OSGeo.OSR.SpatialReference reference = geometryDef == null ? null : Reference(geometryDef))
                {
                    Layer layer = DataSource.CreateLayer(name, reference, geometryType, options.ToArray());
                    foreach (XElement field in fields)
                    {
                        FieldType? type = FieldType(Value(field, "Type"));
                        if (type == null) continue;
                        using (var fieldDefn = new FieldDefn(Value(field, "Name"), type.Value))
                        {
                            if (type == OSGeo.OGR.FieldType.OFTString && int.TryParse(Value(field, "Length"), out int length) && length > 0)
                                fieldDefn.SetWidth(length);
                            layer.CreateField(fieldDefn, 0);
                        }
                    }
                    return new Table(layer);
                }
            }
            catch (ApplicationException e)
            {
                throw new FileGDBException("Cannot create the table " + name + ": " + e.Message, e);
            }
        }

        public Table OpenTable(string path)
        {
            Layer layer = DataSource.GetLayerByName(path.TrimStart('\\'));
            if (layer == null) throw new FileGDBException("Cannot find the table " + path);
            return new Table(layer);
        }

        /// <summary>Closes the geodatabase, writing what was inserted.</summary>
        public void Close()
        {
            _dataSource?.Dispose();
            _dataSource = null;
        }

        public void Dispose() => Close();

        private static string Value(XElement element, string childName) =>
            element.Elements().FirstOrDefault(e => e.Name.LocalName == childName)?.Value;

        private static OSGeo.OSR.SpatialReference Reference(XElement geometryDef)
        {
            XElement spatialReference = geometryDef.Elements().FirstOrDefault(e => e.Name.LocalName == "SpatialReference");
            if (spatialReference == null) return null;
            string wkt = Value(spatialReference, "WKT");
            if (!string.IsNullOrEmpty(wkt)) return new OSGeo.OSR.SpatialReference(wkt);
            if (!int.TryParse(Value(spatialReference, "LatestWKID") ?? Value(spatialReference, "WKID"), NumberStyles.Integer,
                    CultureInfo.InvariantCulture, out int wkid)) return null;
            var reference = new OSGeo.OSR.SpatialReference("");
            reference.ImportFromEPSG(wkid == 102100 ? 3857 : wkid);
            return reference;
        }

        private static wkbGeometryType GeometryType(string esriGeometryType)
        {
            switch (esriGeometryType)
            {
                case "esriGeometryPoint": return wkbGeometryType.wkbPoint;
                case "esriGeometryMultipoint": return wkbGeometryType.wkbMultiPoint;
                case "esriGeometryPolyline": return wkbGeometryType.wkbMultiLineString;
                case "esriGeometryPolygon": return wkbGeometryType.wkbMultiPolygon;
                // A multipatch definition throws in this stub, while the FileGDB API can create
                // multipatch feature classes.
                default: throw new FileGDBException("Unsupported geometry type " + esriGeometryType);
            }
        }

        /// <summary>The column type of an esriFieldType; null for the object id and shape, which the layer holds itself.</summary>
        private static FieldType? FieldType(string esriFieldType)
        {
            switch (esriFieldType)
            {
                case "esriFieldTypeOID":
                case "esriFieldTypeGeometry":
                    return null;
                case "esriFieldTypeSmallInteger":
                case "esriFieldTypeInteger":
                    return OSGeo.OGR.FieldType.OFTInteger;
                case "esriFieldTypeSingle":
                case "esriFieldTypeDouble":
                    return OSGeo.OGR.FieldType.OFTReal;
                case "esriFieldTypeDate":
                    return OSGeo.OGR.FieldType.OFTDateTime;
                case "esriFieldTypeString":
                case "esriFieldTypeGUID":
                case "esriFieldTypeGlobalID":
                    return OSGeo.OGR.FieldType.OFTString;
                default:
                    // Blob, raster and XML fields throw in this stub, while the FileGDB API
                    // creates tables that have them.
                    throw new FileGDBException("Unsupported field type " + esriFieldType);
            }
        }
    }
}
