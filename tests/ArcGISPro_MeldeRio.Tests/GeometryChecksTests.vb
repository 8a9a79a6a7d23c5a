Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.ZALDABEX
Imports System.Windows.Controls
Imports Xunit

''' <summary>
''' The geometry checks (part 016) reached through the add-in's check tasks, headless (no calling
''' window), on a layer of the active map built here.
''' </summary>
Public Class GeometryChecksTests

    ''' <summary>
    ''' Builds the layer on its own map, opened in a map view, with one feature per shape in the
    ''' order given.
    ''' </summary>
    Private Shared Function CheckedLayer(type As GeometryType, ParamArray shapes As ArcGIS.Core.Geometry.Geometry()) As FeatureLayer
        Dim featureClass As New FeatureClass("checked", type, Projected, New List(Of Field))
        For Each shape In shapes
            featureClass.CreateFeature(shape)
        Next
        Dim map As New Map("Carte", Projected)
        MapView.Open(map)
        Return LayerFactory.Instance.CreateFeatureLayer(featureClass, map)
    End Function

    Private Shared Function Pts(ParamArray xy As Double()) As List(Of MapPoint)
        ' Pairs the numbers as (x, y), so six numbers give three points. An odd last number is
        ' dropped by the integer division.
        Return Enumerable.Range(0, xy.Length \ 2).Select(Function(i) MapPointBuilderEx.CreateMapPoint(xy(2 * i), xy(2 * i + 1), Projected)).ToList()
    End Function

    <Fact>
    Public Async Function ProximiteInter_ReportsEachCloseSpotOnce_DrawsThem_AndSkipsSmallLines() As Task
        ' The first two lines run parallel, 0.5 apart, which is within the tolerance of 1. The
        ' third line is far from both.
        Dim layer = CheckedLayer(GeometryType.Polyline,
                                   PolylineBuilderEx.CreatePolyline(Pts(0, 0, 100, 0), Projected),
                                   PolylineBuilderEx.CreatePolyline(Pts(0, 0.5, 100, 0.5), Projected),
                                   PolylineBuilderEx.CreatePolyline(Pts(500, 500, 600, 500), Projected))
        Dim task As New ProximiteInterGeometrieTask(layer, 1, 0, True, Nothing)
        Await task.Execute()

        Dim spots = task.TotalErrorPoints.Select(Function(e) (e.Point.X, e.Point.Y)).ToList()
        ' Close spots include the start of the second line, (0, 0.5), and the end of the first,
        ' (100, 0).
        Assert.Contains((0.0, 0.5), spots)
        Assert.Contains((100.0, 0.0), spots)
        Assert.DoesNotContain((500.0, 500.0), spots)
        ' No spot appears twice, and the message text carries the number of spots.
        Assert.Equal(spots.Count, spots.Distinct().Count())
        Assert.Contains(spots.Count.ToString(), task.Messages)
        ' A marker and a circle for each spot, on a new graphics layer.
        Dim graphics = layer.Map.GetLayersAsFlattenedList().OfType(Of GraphicsLayer).Single()
        ' Each spot is drawn as two graphic elements.
        Assert.Equal(2 * spots.Count, graphics.GetElements().Count)

        ' Lines shorter than the threshold take no part in the check.
        Dim ignored As New ProximiteInterGeometrieTask(layer, 1, 200, False, Nothing)
        Await ignored.Execute()
        ' Every line is 100 long, under the 200 threshold, so no line is checked and no spot is
        ' found.
        Assert.Empty(ignored.TotalErrorPoints)
    End Function

    <Fact>
    Public Async Function ProximiteIntra_FindsTheNarrowNeckOfAPolygon() As Task
        ' A U whose two arms come within 0.2 of each other.
        Dim layer = CheckedLayer(GeometryType.Polygon,
                                   PolygonBuilderEx.CreatePolygon(Pts(0, 0, 0, 100, 49, 100, 49, 20, 49.2, 20, 49.2, 100, 100, 100, 100, 0), Projected))
        Dim task As New ProximiteIntraGeometrieTask(layer, 0.5, 0, False, Nothing)
        Await task.Execute()

        Dim spots = task.TotalErrorPoints.Select(Function(e) (e.Point.X, e.Point.Y)).ToList()
        Assert.Contains((49.0, 100.0), spots)
        Assert.Contains((49.2, 100.0), spots)
        Assert.DoesNotContain((0.0, 0.0), spots)
    End Function

    <Fact>
    Public Async Function AngleInterne_ReportsTheSpikeVertex_NotTheRightAngles() As Task
        ' A square with a thin spike on its top side: the spike's tip turns by about 2 degrees.
        Dim layer = CheckedLayer(GeometryType.Polygon,
                                   PolygonBuilderEx.CreatePolygon(Pts(0, 0, 0, 100, 49, 100, 50, 150, 51, 100, 100, 100, 100, 0), Projected))
        Dim task As New AngleInterneTask(layer, 10, 0, True, Nothing)
        Await task.Execute()

        Dim spike = Assert.Single(task.TotalErrorPoints)
        Assert.Equal((50.0, 150.0), (spike.Point.X, spike.Point.Y))
        Assert.Equal(AngleInterneTask.ERROR_TYPE, spike.Type)
        ' The spike is marked by a single graphic, a line of three points.
        Dim arrow = layer.Map.GetLayersAsFlattenedList().OfType(Of GraphicsLayer).Single().GetElements().Single()
        Assert.Equal(3, CType(arrow.Graphic, ArcGIS.Core.CIM.CIMLineGraphic).Line.PointCount)
    End Function

    <Fact>
    Public Async Function Window_RunsTheChosenChecks_ListsAndDrawsTheErrors() As Task
        Dim map = NewMap()
        Dim layer = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field),
                             PolygonBuilderEx.CreatePolygon(Pts(0, 0, 0, 100, 49, 100, 50, 150, 51, 100, 100, 100, 100, 0), Projected))

        Await OnUi(Async Function()
                       ' Index 2 of the geoprocessing gallery opens the check window, whose layer
                       ' box starts on the map's only layer.
                       Dim wnd = Await ClickGalleryItem(Of WndGeometriesZALDABEX)("ArcGISPro_MeldeRio_GeoprocessingGallery", 2)
                       Assert.Same(layer, Element(Of ComboBox)(wnd, "cboLayer").SelectedItem)
                       Element(Of CheckBox)(wnd, "chkAngle").IsChecked = True
                       Element(Of TextBox)(wnd, "txtAngle").Text = "10"
                       Element(Of TextBox)(wnd, "txtSmall").Text = "0"
                       Element(Of CheckBox)(wnd, "chkGraphics").IsChecked = True
                       Await wnd.RunAsync()
                       ' The results text begins with the error count, 1, for the spike.
                       Assert.StartsWith("1 ", Element(Of TextBox)(wnd, "txtResults").Text)
                   End Function)

        Assert.Single(map.GetLayersAsFlattenedList().OfType(Of GraphicsLayer).Single().GetElements())
    End Function

End Class
