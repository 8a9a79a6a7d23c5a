/*
 * Writes one spatial feature to a new worksheet in the Excel package at a given path, then saves
 * the package. The feature's label, read from project storage, names the sheet and fills a banner
 * in row 1. A running row counter then places one measurement row that depends on the geometry
 * type. After that come one name and value row per attribute, and finally the image attributes as
 * pictures laid side by side below the rows. Point coordinates go through a spatial reference that
 * is created once and shared by every instance.
 */
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using OfficeOpenXml;
using OfficeOpenXml.Style;
using System.Drawing;
using System.IO;
using SELVEREN.Aspect.ArcGIS;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace SELVEREN.Aspect.Desktop
{
    public class ExcelWriter
    {
        private static SpatialReference _spatialReference;

        public static SpatialReference SpatialReference
        {
            // Created from the ID on first access and cached in the static field, so later calls
            // and all instances reuse it.
            get { return _spatialReference ?? (_spatialReference = SpatialReference.Create(102100)); }
        }

        public void WriteToExcel(string path, SpatialFeature feature, IProjectStorage storage)
        {
            FileInfo fi = new FileInfo(path);
            // If the file already exists, its workbook is loaded and the new sheet is added beside
            // the existing ones.
            ExcelPackage ep = new ExcelPackage(fi);

            FeatureLabel label = storage.GetFeatureLabel(feature.Key);

            // The label text is also the sheet name, so it must not already be used in the
            // workbook.
            ExcelWorksheet ws = ep.Workbook.Worksheets.Add(label.Text);

            ws.Cells["A1"].Value = label.Text;
            ws.Cells["A1"].Style.Font.Bold = true;
            ws.Cells["A1"].Style.Font.Color.SetColor(Color.White);
            ws.Cells["A1"].Style.Fill.PatternType = ExcelFillStyle.Solid;
            ws.Cells["A1"].Style.Fill.BackgroundColor.SetColor(Color.DodgerBlue);
            // Row 1 is merged across columns 1 to 10 (A to J) so that the centred title spans
            // them.
            ws.Cells[1, 1, 1, 10].Merge = true;
            ws.Cells[1, 1, 1, 10].Style.HorizontalAlignment = ExcelHorizontalAlignment.Center;
            ws.DefaultRowHeight = 16;

            var statisticAttributes = storage.GetAttributeListForFeature(feature.Key);
            // This is the next free row: it starts under the banner and each written row advances
            // it.
            int currentPosition = 2;

            // Only polygons, polylines and points get a measurement row; for any other type, the
            // attributes start at row 2.
            if (feature.FeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polygon)
            {
                // "0.####" keeps up to four decimals and drops trailing zeros, e.g. 1234.50001
                // gives "1234.5". The cell holds text, not a number.
                ws.Cells[currentPosition, 2].Value = ((ESRI.ArcGIS.Mobile.Geometries.Polygon)feature.Geometry).GetArea(MeasureUnit.Feet).ToString("0.####");
                ws.Cells[currentPosition, 1].Style.Font.Bold = true;
                ws.Cells[currentPosition, 1].Value = "Sq. Ft.";
                currentPosition = currentPosition + 1;

                ws.Cells[currentPosition, 2].Value = ((ESRI.ArcGIS.Mobile.Geometries.Polygon)feature.Geometry).GetPerimeter(MeasureUnit.Feet).ToString("0.####");
                ws.Cells[currentPosition, 1].Style.Font.Bold = true;
                ws.Cells[currentPosition, 1].Value = "Perimeter (ft)";
                currentPosition = currentPosition + 1;
            }
            else if (feature.FeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polyline)
            {
                ws.Cells[currentPosition, 2].Value = ((ESRI.ArcGIS.Mobile.Geometries.Polyline)feature.Geometry).GetLength(MeasureUnit.Feet).ToString("0.####");
                ws.Cells[currentPosition, 1].Style.Font.Bold = true;
                ws.Cells[currentPosition, 1].Value = "Length (ft)";
                currentPosition = currentPosition + 1;
            }
            else if (feature.FeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point)
            {
                var coord = ((ESRI.ArcGIS.Mobile.Geometries.Point)feature.Geometry).Coordinate;
                // The coordinate is converted to WGS84 and then written Y first, e.g. X=-122.4,
                // Y=37.7 gives "37.7, -122.4".
                coord = SpatialReference.ToWgs84(coord);

                var latlong = coord.Y + ", " + coord.X;

                ws.Cells[currentPosition, 2].Value = latlong;
                ws.Cells[currentPosition, 1].Style.Font.Bold = true;
                ws.Cells[currentPosition, 1].Value = "Lat, Long";
                currentPosition = currentPosition + 1;
            }

            // With no attribute list, no attribute rows or pictures are written, but the package
            // is still saved.
            if (statisticAttributes != null)
            {
                System.Collections.Generic.List<ImageAttribute> images = new System.Collections.Generic.List<ImageAttribute>();

                foreach (var attribute in statisticAttributes)
                {
                    // Value types write column 2 and then jump to the Header case, which writes
                    // the bold name in column 1 and advances the row. Headers get only the name,
                    // media types get no row, and an unknown type throws before Save.
                    switch (attribute.DataType)
                    {
                        case AttributeDataType.Numeric:
                        case AttributeDataType.String:
                        case AttributeDataType.Lookup:
                            ws.Cells[currentPosition, 2].Value = attribute.GetValue();
                            goto case AttributeDataType.Header;

                        case AttributeDataType.DateTime:
                            // The ToString call uses the current culture's date format.
                            ws.Cells[currentPosition, 2].Value = ((DateTimeAttribute)attribute).Value.ToString();
                            goto case AttributeDataType.Header;

                        case AttributeDataType.Image:
                        case AttributeDataType.File:
                        case AttributeDataType.Url:
                        case AttributeDataType.Audio:
                            // For an attribute that is not an ImageAttribute, the "as" cast yields
                            // null; such entries are skipped below.
                            images.Add(attribute as ImageAttribute);
                            break;

                        case AttributeDataType.Header:
                            ws.Cells[currentPosition, 1].Style.Font.Bold = true;
                            ws.Cells[currentPosition, 1].Value = attribute.Name;
                            currentPosition = currentPosition + 1;
                            break;

                        default:
                            throw new System.ArgumentOutOfRangeException();
                    }
                }

                int width = 0;

                // Column 1 is fitted after all the names are written, so it matches the longest
                // name.
                ws.Column(1).AutoFit();

                foreach (var attribute in images)
                {
                    if (attribute == null)
                    {
                        continue;
                    }

                    Image image = attribute.Value;

                    if (image != null)
                    {
                        var picture = ws.Drawings.AddPicture(attribute.Name, image);
                        // The top offset is three rows past the last written row at 16 pixels per
                        // row, e.g. row 6 gives 144. The left offset is the sum of the earlier
                        // image widths, e.g. 0, then 200 after a 200-pixel image.
                        picture.SetPosition((currentPosition + 3) * 16, width);
                        // Each picture keeps its own pixel size.
                        picture.SetSize(image.Width, image.Height);
                        width = width + image.Width;
                    }
                }
            }


            ep.Save();
        }
    }
}
