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

    <Fact>
    Public Async Function Centroids_GalleryItemWindow_WritesAPointInsideEachPolygonWithItsAttributes() As Task
        Dim map = NewMap()
        ' An L-shaped polygon, whose centroid falls outside it, and a square.
        Dim ell = PolygonBuilderEx.CreatePolygon(Pts(0, 0, 0, 100, 10, 100, 10, 10, 100, 10, 100, 0), Projected)
        Dim polygons = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("NOM", FieldType.String, 20)}, ell, Square(200, 0, 10))
        SetValues(polygons, "NOM", "L", "carré")
        Dim points = AddLayer(map, "centres", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndCentroid)("ArcGISPro_MeldeRio_GeneralGallery", 1)
                       ' Both boxes start on the map's only polygon layer and only point layer
                       ' without being set.
                       Assert.Same(polygons, Element(Of ComboBox)(wnd, "cboInput").SelectedItem)
                       Assert.Same(points, Element(Of ComboBox)(wnd, "cboOutput").SelectedItem)
                       Element(Of CheckBox)(wnd, "chkInside").IsChecked = True
                       Await wnd.RunAsync()
                   End Function)

        ' Each point takes its polygon's NOM, in input order.
        Assert.Equal({"L", "carré"}, Values(points, "NOM"))
        Dim written = Shapes(points).Cast(Of MapPoint).ToList()
        Assert.True(GeometryEngine.Instance.Contains(ell, written(0)))
        ' The square from 200 to 210 keeps its plain centre, (205, 5).
        Assert.Equal((205.0, 5.0), (written(1).X, written(1).Y))
    End Function

    <Fact>
    Public Async Function ChangeGeometryType_PointsIntoLines_GroupedByField_SplitWhereTooFarApart() As Task
        Dim map = NewMap()
        ' Group A has points at 0, 10 and 20, then a gap of 480 to 500 and 510. Group B has two
        ' points 10 apart.
        Dim points = AddLayer(map, "sommets", GeometryType.Point, {New Field("PARCELLE", FieldType.String, 10)},
                              Pts(0, 0).Single(), Pts(10, 0).Single(), Pts(20, 0).Single(), Pts(500, 0).Single(), Pts(510, 0).Single(),
                              Pts(0, 50).Single(), Pts(10, 50).Single())
        SetValues(points, "PARCELLE", "A", "A", "A", "A", "A", "B", "B")
        Dim lines = AddLayer(map, "lignes", GeometryType.Polyline, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndChangeGeometryType)("ArcGISPro_MeldeRio_ConversionGallery", 1)
                       Element(Of ComboBox)(wnd, "cboInput").SelectedItem = points
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = lines
                       Element(Of ComboBox)(wnd, "cboGroupBy").SelectedItem = "PARCELLE"
                       Element(Of TextBox)(wnd, "txtMaxDistance").Text = "100"
                       Await wnd.RunAsync()
                   End Function)

        Assert.Equal({"A", "A", "B"}, Values(lines, "PARCELLE"))
        Assert.Equal({20.0, 10.0, 10.0}, Shapes(lines).Select(Function(l) GeometryEngine.Instance.Length(l)))

        ' A conversion into the input's own geometry type is refused before anything is read.
        Dim same As New ChangeGeometryType(points, New ArcGISPro_MeldeRio.Geometry.Geometry(ArcGIS.Core.CIM.esriGeometryType.esriGeometryPoint), points, False, Nothing)
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() same.Execute())
    End Function

    <Fact>
    Public Async Function ChangeGeometryType_LinesIntoPoints_WithAGroupingField_APointForEachVertex() As Task
        Dim map = NewMap()
        Dim lines = AddLayer(map, "chemins", GeometryType.Polyline, {New Field("PARCELLE", FieldType.String, 10)},
                             PolylineBuilderEx.CreatePolyline(Pts(0, 0, 10, 0, 10, 10), Projected), PolylineBuilderEx.CreatePolyline(Pts(50, 0, 60, 0), Projected))
        SetValues(lines, "PARCELLE", "A", "A")
        Dim points = AddLayer(map, "sommets", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndChangeGeometryType)("ArcGISPro_MeldeRio_ConversionGallery", 1)
                       Element(Of ComboBox)(wnd, "cboInput").SelectedItem = lines
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = points
                       Element(Of ComboBox)(wnd, "cboGroupBy").SelectedItem = "PARCELLE"
                       Element(Of TextBox)(wnd, "txtMaxDistance").Text = "0"
                       Await wnd.RunAsync()
                   End Function)

        ' Grouping joins points only: each line still gives its own vertices.
        Assert.Equal({"A", "A", "A", "A", "A"}, Values(points, "PARCELLE"))
        ' Vertices come out in line order, the first line's three before the second line's two.
        Assert.Equal({(0.0, 0.0), (10.0, 0.0), (10.0, 10.0), (50.0, 0.0), (60.0, 0.0)}, Shapes(points).Cast(Of MapPoint).Select(Function(p) (p.X, p.Y)))
    End Function

    <Fact>
    Public Async Function TransferFeatures_CopiesTheSelectedFeaturesWithTheirAttributes_IntoTheTargetLayer() As Task
        Dim map = NewMap()
        Dim source = AddLayer(map, "source", GeometryType.Polygon, {New Field("NOM", FieldType.String, 20)}, Square(0, 0, 10), Square(50, 0, 10))
        SetValues(source, "NOM", "premier", "second")
        ' Object ID 2 is the second square, named second, and it is the only feature copied.
        source.Select(New QueryFilter With {.ObjectIDs = {2L}})
        Dim target = AddLayer(map, "cible", GeometryType.Polygon, {New Field("NOM", FieldType.String, 20)}, Square(100, 0, 10))
        ' This point layer gives the output list a layer of another geometry type to leave out.
        AddLayer(map, "points", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndTransferFeatures)("ArcGISPro_MeldeRio_GeoprocessingGallery", 1)
                       Element(Of ComboBox)(wnd, "cboInput").SelectedItem = source
                       ' Only the other layers of the same geometry type are offered.
                       Assert.Equal({target}, Element(Of ComboBox)(wnd, "cboOutput").Items.Cast(Of FeatureLayer))
                       Element(Of CheckBox)(wnd, "chkSelection").IsChecked = True
                       Await wnd.RunAsync()
                   End Function)

        ' The target's own square comes first with a null NOM. The copied feature follows with its
        ' name and its shape starting at x 50.
        Assert.Equal(New Object() {Nothing, "second"}, Values(target, "NOM"))
        Assert.Equal(50.0, Shapes(target)(1).Extent.XMin)
    End Function

    <Fact>
    Public Async Function DetectOverlaps_ListsEachOverlappingPair_WritesTheCommonAreas_SelectsTheFeatures() As Task
        Dim map = NewMap()
        ' 1 and 2 overlap, 2 and 4 overlap, 1 and 4 only touch, 3 stands alone.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field), Square(0, 0, 10), Square(5, 5, 10), Square(100, 0, 10), Square(10, 0, 10))
        Dim zones = AddLayer(map, "superpositions", GeometryType.Polygon, New List(Of Field))
        Dim listed As List(Of String) = Nothing

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of TroueeSuperposition.WndDetectionSuperposition)("ArcGISPro_MeldeRio_SuperpositionGallery", 0)
                       Element(Of ComboBox)(wnd, "cboInput").SelectedItem = stands
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = zones
                       Element(Of CheckBox)(wnd, "chkSelectOverlaps").IsChecked = True
                       Await wnd.RunAsync()
                       Dim output = System.Windows.Application.Current.Windows.OfType(Of TroueeSuperposition.WndDetectionSuperpOutput).Single()
                       ' What the output window lists (its list is filled from it when the window loads).
                       listed = CType(output.GetType().GetField("output", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(output), List(Of String))
                   End Function)

        Assert.Equal(2, listed.Count)
        ' The first pair listed names features 1 and 2.
        Assert.Contains("1", listed(0))
        Assert.Contains("2", listed(0))
        Assert.Equal({25.0, 25.0}, Shapes(zones).Select(Function(z) GeometryEngine.Instance.Area(z)))
        ' Every feature in an overlapping pair is selected and 3 is not. The IDs are sorted so the
        ' comparison does not depend on selection order.
        Assert.Equal({1L, 2L, 4L}, stands.GetSelection().GetObjectIDs().OrderBy(Function(id) id))
    End Function

    <Fact>
    Public Async Function SamplePlots_OnAFixedGrid_NumberedRowByRowFromTheNorthWest_GridDrawn() As Task
        Dim map = NewMap()
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field), Square(0, 0, 100))
        Dim plots = AddLayer(map, "placettes", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of Sondage.WndCreationPlacettes)("ArcGISPro_MeldeRio_GeoprocessingGallery", 3)
                       Assert.Same(stands, Element(Of ComboBox)(wnd, "cboPeuplements").SelectedItem)
                       Assert.Same(plots, Element(Of ComboBox)(wnd, "cboOutput").SelectedItem)
                       Element(Of RadioButton)(wnd, "radGridSize").IsChecked = True
                       For Each box In {"txtGridX", "txtGridY"}
                           Element(Of TextBox)(wnd, box).Text = "30"
                       Next
                       For Each box In {"txtAngle", "txtBuffer", "txtMinArea", "txtMinGrid"}
                           Element(Of TextBox)(wnd, box).Text = "0"
                       Next
                       Element(Of CheckBox)(wnd, "chkGrid").IsChecked = True
                       Await wnd.RunAsync()
                   End Function)

        ' Nodes 30 m apart around the stand's centre: 3 rows of 3.
        Assert.Equal(Enumerable.Range(1, 9).Select(Function(i) CObj(i.ToString())), Values(plots, "NO_PE"))
        Dim first = CType(Shapes(plots)(0), MapPoint)
        ' The square runs 0 to 100 with its centre at 50, so the nodes sit at 20, 50 and 80 on
        ' each axis. The first plot is the north-west node, (20, 80).
        Assert.Equal((20.0, 80.0), (first.X, first.Y))
        Assert.NotEmpty(map.GetLayersAsFlattenedList().OfType(Of GraphicsLayer).Single(Function(l) l.Name = "Graphics").GetElements())

        ' Plots are placed in polygons only.
        Dim onPoints As New Sondage.PlanSondageTask(New Sondage.GridSizePlanSondageTaskParameters(plots, False, 30, 30), plots, Nothing, map)
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() onPoints.Execute())
    End Function

    <Fact>
    Public Async Function SamplePlots_GroupedByAField_OnAnEmptyStandLayer_PlaceNoPlot() As Task
        Dim map = NewMap()
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("GROUPE", FieldType.String, 10)})
        Dim plots = AddLayer(map, "placettes", GeometryType.Point, New List(Of Field))

        ' The grouping field exists on the stand layer, but the layer has no features to group.
        Dim plan As New Sondage.PlanSondageTask(New Sondage.GridSizePlanSondageTaskParameters(stands, False, 30, 30) With {.GroupByPeuplementFieldName = "GROUPE"}, plots, Nothing, map)
        Await plan.Execute()

        ' No group yields a result, so no plot is written.
        Assert.Empty(plan.ListOfResults)
        Assert.Empty(Values(plots, "NO_PE"))
    End Function

    <Fact>
    Public Async Function SamplePlots_ATargetCountNotMet_IsMarkedOnTheTasksOwnMap_WhateverMapIsActive() As Task
        Dim map = NewMap()
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field), Square(0, 0, 100))
        Dim plots = AddLayer(map, "placettes", GeometryType.Point, New List(Of Field))
        ' Plots at least 50 m apart: 50 of them can't fit in a 100 m square.
        Dim parameters As New Sondage.NbPlacettePlanSondageTaskParameters(stands, False, 50) With {.MinimumGridSize = 50}
        Dim other As New Map("Autre", Projected)
        ' Opening another map makes it the active view, so a task that marked errors on the active
        ' map would put them there.
        MapView.Open(other)

        Await New Sondage.PlanSondageTask(parameters, plots, Nothing, map).Execute()

        ' The shortfall is drawn on the GraphicsErreur layer of the task's map, and the active map
        ' gets no graphics layer at all.
        Assert.NotEmpty(map.GetLayersAsFlattenedList().OfType(Of GraphicsLayer).Single(Function(l) l.Name = "GraphicsErreur").GetElements())
        Assert.Empty(other.GetLayersAsFlattenedList().OfType(Of GraphicsLayer))
    End Function

End Class
