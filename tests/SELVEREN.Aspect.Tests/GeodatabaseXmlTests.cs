/*
 * Checks that a feature class description, written through a serializer for its base type
 * DataElement, names its derived type with the esri prefix. Read back through the same base type
 * serializer, it must return a DEFeatureClass with its nested values intact.
 */
using System.IO;
using System.Xml.Serialization;
using SELVEREN.Aspect.ArcGIS.Geodatabase;
using SELVEREN.Common.Serialization;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class GeodatabaseXmlTests
    {
        [Fact]
        public void FeatureClassDescriptionIsWrittenAsADataElementAndReadBack()
        {
            // Every collection property is set, with empty arrays where nothing is needed and
            // PropertyArray set to null, so the writer has to handle both cases.
            var featureClass = new DEFeatureClass
            {
                Name = "valve",
                CatalogPath = "\\valve",
                DatasetType = esriDatasetType.esriDTFeatureClass,
                HasOID = true,
                OIDFieldName = "OBJECTID",
                ShapeFieldName = "SHAPE",
                ShapeType = esriGeometryType.esriGeometryPoint,
                ConfigurationKeyword = string.Empty,
                Fields = new Fields { FieldArray = new[] { new Field { Name = "OBJECTID", Type = esriFieldType.esriFieldTypeOID } } },
                Indexes = new Indexes { IndexArray = new[] { new Index { Name = "FDO_OBJECTID", IsUnique = true, Fields = new Fields { FieldArray = new[] { new Field { Name = "OBJECTID", Type = esriFieldType.esriFieldTypeOID } } } } } },
                SpatialReference = new ProjectedCoordinateSystem { WKID = 102100, WKIDSpecified = true },
                ExtensionProperties = new PropertySet { PropertyArray = null },
                RelationshipClassNames = new string[0],
                ControllerMemberships = new ControllerMembership[0],
            };
            // Binds the esri prefix to the schema namespace, so the output uses the prefix that
            // the check below looks for.
            var namespaces = new XmlSerializerNamespaces();
            namespaces.Add("esri", "http://www.esri.com/schemas/ArcGIS/10.1");
            var writer = new StringWriter();
            new XmlSerializer<DataElement>().Serialize(writer, featureClass, namespaces);
            var xml = writer.ToString();

            Assert.Contains("esri:DEFeatureClass", xml);
            // Reading with the base type serializer must still give a DEFeatureClass, or the cast
            // throws.
            var read = (DEFeatureClass)new XmlSerializer<DataElement>().Deserialize(new StringReader(xml));
            Assert.Equal("valve", read.Name);
            Assert.Equal(esriDatasetType.esriDTFeatureClass, read.DatasetType);
            Assert.Equal("FDO_OBJECTID", read.Indexes.IndexArray[0].Name);
            // SpatialReference also comes back as its derived type, so nested derived types
            // survive the round trip as well.
            Assert.Equal(102100, ((ProjectedCoordinateSystem)read.SpatialReference).WKID);
        }
    }
}
