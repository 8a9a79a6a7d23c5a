Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Geoprocess
Imports System.Windows.Controls
Imports Xunit

''' <summary>
''' The gallery jobs that turn one layer into another, from the gallery item through the window
''' to the layer written.
''' </summary>
Public Class GeoprocessTests

    Private Shared Function Values(layer As FeatureLayer, field As String) As List(Of Object)
        Dim result As New List(Of Object)
        Using cursor = layer.GetTable().Search()
            While cursor.MoveNext()
                result.Add(cursor.Current(field))
            End While
        End Using
        Return result
    End Function

    Private Shared Sub SetValues(layer As FeatureLayer, field As String, ParamArray values As Object())
        Using cursor = layer.GetTable().Search()
            For Each value In values
                cursor.MoveNext()
                cursor.Current(field) = value
            Next
        End Using
    End Sub

    Private Shared Function Shapes(layer As FeatureLayer) As List(Of ArcGIS.Core.Geometry.Geometry)
        Return Values(layer, layer.GetFeatureClass().GetDefinition().GetShapeField()).Cast(Of ArcGIS.Core.Geometry.Geometry).ToList()
    End Function

    <Fact>
    Public Async Function Centroids_GalleryItemWindow_WritesAPointInsideEachPolygonWithItsAttributes() As Task
        Dim map = NewMap()
        ' An L-shaped polygon, whose centroid falls outside it, and a square.
        Dim ell = PolygonBuilderEx.CreatePolygon(Pts(0, 0, 0, 100, 10, 100, 10, 10, 100, 10, 100, 0), Projected)
        Dim polygons = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("NOM", FieldType.String, 20)}, ell, Square(200, 0, 10))
        SetValues(polygons, "NOM", "L", "carré")
        Dim points = AddLayer(map, "centres", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = ClickGalleryItem(Of WndCentroid)("ArcGISPro_MeldeRio_GeneralGallery", 1)
                       Assert.Same(polygons, Element(Of ComboBox)(wnd, "cboInput").SelectedItem)
                       Assert.Same(points, Element(Of ComboBox)(wnd, "cboOutput").SelectedItem)
                       Element(Of CheckBox)(wnd, "chkInside").IsChecked = True
                       Await wnd.RunAsync()
                       wnd.Close()
                   End Function)

        Assert.Equal({"L", "carré"}, Values(points, "NOM"))
        Dim written = Shapes(points).Cast(Of MapPoint).ToList()
        Assert.True(GeometryEngine.Instance.Contains(ell, written(0)))
        Assert.Equal((205.0, 5.0), (written(1).X, written(1).Y))
    End Function

End Class
