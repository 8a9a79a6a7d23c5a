Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Calcul
Imports System.Windows.Controls
Imports Xunit

''' <summary>Area, perimeter and length into fields, from the gallery item through the window.</summary>
Public Class CalculTests

    <Fact>
    Public Async Function AreaPerimeterLength_WrittenIntoTheConfiguredFields_OfTheSelectionOnly() As Task
        Dim map = NewMap()
        ' A 200 m square (4 ha, 800 m around) and a 50 m square; a 3-4-5 line.
        Dim polygons = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field), Square(0, 0, 200), Square(500, 0, 50))
        Dim lines = AddLayer(map, "chemins", GeometryType.Polyline, New List(Of Field), PolylineBuilderEx.CreatePolyline(Pts(0, 0, 30, 40), Projected))
        ' Only ObjectID 1, the 200 m square, is selected; lines.Select() with no filter selects
        ' every line.
        polygons.Select(New QueryFilter With {.ObjectIDs = {1L}})
        lines.Select()

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndCalculSupPerim)("ArcGISPro_MeldeRio_CalculationsGallery", 0)
                       Dim entries = wnd.Layers.ToDictionary(Function(l) l.Name)
                       ' The line layer is not a polygon layer, so only its perimeter option is
                       ' used.
                       Assert.False(entries("chemins").IsPolygon)
                       entries("peuplements").Superficie = True
                       entries("peuplements").Perimetre = True
                       entries("chemins").Perimetre = True
                       ' chkSelection limits the job to selected features, which leaves the second
                       ' square without values.
                       Element(Of CheckBox)(wnd, "chkSelection").IsChecked = True
                       Await wnd.RunAsync()
                   End Function)

        ' 200 × 200 m = 40 000 m², that is 4 ha, and 4 × 200 = 800 m around; the unselected 50 m
        ' square stays Nothing.
        Assert.Equal(New Object() {4.0, Nothing}, Values(polygons, "SUPERFICIE"))
        Assert.Equal(New Object() {800.0, Nothing}, Values(polygons, "PERIMETRE"))
        ' For a line, the perimeter option writes into LONGUEUR: from 0,0 to 30,40 is a 3-4-5
        ' triangle's hypotenuse, 50 m.
        Assert.Equal(New Object() {50.0}, Values(lines, "LONGUEUR"))
        ' FindField returning -1 shows that no area field was added to the line layer.
        Assert.Equal(-1, lines.GetTable().GetDefinition().FindField("SUPERFICIE"))
    End Function

End Class
