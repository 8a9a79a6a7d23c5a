Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Geoprocess
Imports ArcGISPro_MeldeRio.TroueeSuperposition
Imports System.Windows.Controls
Imports Xunit

''' <summary>
''' The gallery jobs that write a new layer (ZM to 2D, erasing, generalization, gaps), from the
''' gallery item through the window to the layer added to the map; the area display; the renaming
''' of same-name layers.
''' </summary>
Public Class NewLayerTests

    ''' <summary>
    ''' Each call gives a new path under the temp folder, so each job run writes its own
    ''' geodatabase.
    ''' </summary>
    Private Shared Function Gdb() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".gdb")
    End Function

    ''' <summary>
    ''' Single fails the test if the job added no layer of that name, or more than one.
    ''' </summary>
    Private Shared Function NewLayer(map As Map, name As String) As FeatureLayer
        Return map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = name)
    End Function

    <Fact>
    Public Async Function ConversionZM_PointsWrittenIn2D_TheirZKeptInAField() As Task
        Dim map = NewMap()
        ' hasZ makes this the only layer with Z values; the point's Z of 150.5 should end up in a
        ' field.
        Dim featureClass As New FeatureClass("bornes", GeometryType.Point, Projected, {New Field("NOM", FieldType.String, 10)}, hasZ:=True)
        featureClass.CreateFeature(MapPointBuilderEx.CreateMapPoint(1, 2, 150.5, Projected), New Dictionary(Of String, Object) From {{"NOM", "A"}})
        Dim bornes = LayerFactory.Instance.CreateFeatureLayer(featureClass, map)
        ' "plat" has no Z or M values, so the window must not offer it.
        AddLayer(map, "plat", GeometryType.Point, New List(Of Field))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndConversionZM)("ArcGISPro_MeldeRio_ConversionGallery", 0)
                       ' Only the layers with Z or M values are offered.
                       Assert.Equal({bornes}, Element(Of ComboBox)(wnd, "cboInput").Items.Cast(Of FeatureLayer))
                       ' The Z values are to be written to the ELEV field.
                       Element(Of TextBox)(wnd, "txtZField").Text = "ELEV"
                       Element(Of TextBox)(wnd, "txtOutputName").Text = "bornes2d"
                       Element(Of TextBox)(wnd, "txtOutputLocation").Text = Gdb()
                       Await wnd.RunAsync()
                   End Function)

        Dim flat = NewLayer(map, "bornes2d")
        ' The written shape is 2D, while ELEV keeps 150.5 and NOM is copied over.
        Assert.False(Shapes(flat).Single().HasZ)
        Assert.Equal({150.5}, Values(flat, "ELEV").Cast(Of Double))
        Assert.Equal({"A"}, Values(flat, "NOM"))

        ' An M value is asked of a layer that has none.
        Dim noM As New ConversionZM(bornes, "", "MESURE", "x", Gdb(), False, Nothing)
        ' Execute must refuse this with an ApplicationException and write nothing.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() noM.Execute())
    End Function

    <Fact>
    Public Async Function EraseIntersection_LinesCutWherePolygonsLie_CoveredFeaturesLeftOut() As Task
        Dim map = NewMap()
        ' The long road runs from x −10 to 20 at y 5, crossing the 0–10 square, which cuts out 10
        ' m. The short road, from (2, 2) to (8, 2), lies wholly inside the square.
        Dim roads = AddLayer(map, "chemins", GeometryType.Polyline, {New Field("NOM", FieldType.String, 10)},
                             PolylineBuilderEx.CreatePolyline(Pts(-10, 5, 20, 5), Projected), PolylineBuilderEx.CreatePolyline(Pts(2, 2, 8, 2), Projected))
        ' Values go to the features in creation order: "long" for the crossing road, "dedans" for
        ' the one inside.
        SetValues(roads, "NOM", "long", "dedans")
        Dim lakes = AddLayer(map, "lacs", GeometryType.Polygon, New List(Of Field), Square(0, 0, 10))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndEraseIntersection)("ArcGISPro_MeldeRio_GeoprocessingGallery", 0)
                       Element(Of ComboBox)(wnd, "cboInput").SelectedItem = roads
                       Element(Of ComboBox)(wnd, "cboErase").SelectedItem = lakes
                       Element(Of TextBox)(wnd, "txtOutputName").Text = "chemins_hors_lacs"
                       Element(Of TextBox)(wnd, "txtOutputLocation").Text = Gdb()
                       Await wnd.RunAsync()
                   End Function)

        Dim cut = NewLayer(map, "chemins_hors_lacs")
        ' Only "long" is left: the road fully covered by the lake is dropped, not kept as an empty
        ' shape.
        Assert.Equal({"long"}, Values(cut, "NOM"))
        Dim line = CType(Shapes(cut).Single(), Polyline)
        Assert.Equal(2, line.PartCount)
        ' The 30 m road less the 10 m inside the lake leaves two 10 m parts, 20 m in all.
        Assert.Equal(20.0, GeometryEngine.Instance.Length(line), 6)

        ' A layer is not erased by itself.
        Dim itself As New EraseIntersection(lakes, lakes, "x", Gdb(), False, Nothing)
        ' A layer used as its own eraser must be refused with an ApplicationException.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() itself.Execute())
    End Function

    <Fact>
    Public Async Function Generalize_RemovesTheVerticesWithinTheDeviation() As Task
        Dim map = NewMap()
        ' The vertex at (5, 0.4) lies 0.4 m off the line from (0, 0) to (10, 0), within the 1 m
        ' deviation. The corner at (10, 10) is 10 m off, so it must stay.
        Dim lines = AddLayer(map, "ruisseaux", GeometryType.Polyline, New List(Of Field),
                             PolylineBuilderEx.CreatePolyline(Pts(0, 0, 5, 0.4, 10, 0, 10, 10), Projected))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndGeneralize)("ArcGISPro_MeldeRio_GeoprocessingGallery", 4)
                       Element(Of TextBox)(wnd, "txtMaxDeviation").Text = "1"
                       Element(Of TextBox)(wnd, "txtOutputName").Text = "ruisseaux_gen"
                       Element(Of TextBox)(wnd, "txtOutputLocation").Text = Gdb()
                       Await wnd.RunAsync()
                   End Function)

        Dim vertices = CType(Shapes(NewLayer(map, "ruisseaux_gen")).Single(), Polyline).Points
        ' Only the middle vertex is removed; the others keep their coordinates and order.
        Assert.Equal({(0.0, 0.0), (10.0, 0.0), (10.0, 10.0)}, vertices.Select(Function(p) (p.X, p.Y)))

        Dim noDeviation As New Generalize(lines, 0, "x", Gdb(), False, Nothing)
        ' A deviation of 0 must be refused with an ApplicationException.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() noDeviation.Execute())
    End Function

    <Fact>
    Public Async Function ExtractGaps_TheHolesFromTheMinimumArea_WithTheirPolygonsAttributes() As Task
        Dim map = NewMap()
        ' The 100 × 100 outer ring has two holes: one 10 × 10 (area 100) and one 2 × 2 (area 4).
        Dim holed = PolygonBuilderEx.CreatePolygon(New List(Of IEnumerable(Of MapPoint)) From {
            Pts(0, 0, 0, 100, 100, 100, 100, 0), Pts(10, 10, 20, 10, 20, 20, 10, 20), Pts(50, 50, 52, 50, 52, 52, 50, 52)}, Projected)
        ' The second polygon, "plein", has no holes, so it must yield no gap.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("NOM", FieldType.String, 10)}, holed, Square(200, 0, 10))
        SetValues(stands, "NOM", "troué", "plein")

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExtractGaps)("ArcGISPro_MeldeRio_SuperpositionGallery", 1)
                       ' With a 50 m² minimum, only the 100 m² hole is kept; the 4 m² hole falls
                       ' below it.
                       Element(Of TextBox)(wnd, "txtMinArea").Text = "50"
                       Element(Of TextBox)(wnd, "txtOutputName").Text = "trouees"
                       Element(Of TextBox)(wnd, "txtOutputLocation").Text = Gdb()
                       Await wnd.RunAsync()
                   End Function)

        Dim gaps = NewLayer(map, "trouees")
        ' Each gap carries the attributes of the polygon it was cut from.
        Assert.Equal({"troué"}, Values(gaps, "NOM"))
        Assert.Equal({100.0}, Shapes(gaps).Select(Function(g) GeometryEngine.Instance.Area(g)))

        Dim points = AddLayer(map, "points", GeometryType.Point, New List(Of Field))
        Dim ofPoints As New ExtractGaps(points, 0, "x", Gdb(), False, Nothing)
        ' A point layer has no holes to extract and must be refused.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() ofPoints.Execute())
    End Function

    <Fact>
    Public Async Function AreaDisplay_AreasAndLengthsOfTheLayers_OfTheSelection_TotalsOfTheTickedOnes() As Task
        Dim map = NewMap()
        ' The squares cover 10 000 m² and 40 000 m², which is 1 ha and 4 ha, 5 ha in all. The road
        ' from (0, 0) to (300, 400) is 500 m long.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, New List(Of Field), Square(0, 0, 100), Square(200, 0, 200))
        AddLayer(map, "chemins", GeometryType.Polyline, New List(Of Field), PolylineBuilderEx.CreatePolyline(Pts(0, 0, 300, 400), Projected))
        Dim entries As List(Of Calcul.MeasureEntry) = Nothing
        Dim totalArea = ""

        Await OnUi(Async Function()
                       ' Item 1 of the calculations gallery opens the area window.
                       Dim wnd = Await ClickGalleryItem(Of Calcul.WndSuperficie)("ArcGISPro_MeldeRio_CalculationsGallery", 1)
                       ' Hectares and metres first.
                       Assert.Equal({5.0, 500.0}, wnd.Entries.Select(Function(e) Math.Round(e.Value, 6)))
                       ' ObjectID 1 is the first square (1 ha); no road is selected.
                       stands.Select(New QueryFilter With {.ObjectIDs = {1L}})
                       Element(Of CheckBox)(wnd, "chkSelection").IsChecked = True
                       wnd.Entries.Single(Function(e) e.Name = "peuplements").IsChecked = False
                       ' RefreshAsync recomputes the entries after the selection option is turned
                       ' on and the stands are unticked.
                       Await wnd.RefreshAsync()
                       entries = wnd.Entries.ToList()
                       totalArea = Element(Of TextBlock)(wnd, "txtTotalArea").Text
                   End Function)

        ' With selection only, the stands show 1 feature of 1 ha and the road 0 features of 0 m.
        Assert.Equal({(1, 1.0), (0, 0.0)}, entries.Select(Function(e) (e.Count, Math.Round(e.Value, 6))))
        ' The unticked polygons are not in the total.
        Assert.Contains(" 0", totalArea)
    End Function

    <Fact>
    Public Async Function RenameSameNameLayers_NumbersEachOfThem_AfterTheUserAgrees() As Task
        Dim map = NewMap()
        AddLayer(map, "Data", GeometryType.Point, New List(Of Field))
        ' The two "Data" layers are the same-name pair; "Autre" must keep its name.
        AddLayer(map, "Data", GeometryType.Point, New List(Of Field))
        AddLayer(map, "Autre", GeometryType.Point, New List(Of Field))
        Dim asked As String = Nothing
        ' The hook stands in for the user's answer: it records the Yes/No prompt's text and
        ' answers Yes.
        MessageBox.Answer = Function(text, buttons)
                                If buttons = System.Windows.MessageBoxButton.YesNo Then asked = text
                                Return System.Windows.MessageBoxResult.Yes
                            End Function
        Try
            ' Rename runs on the application's thread inside Settle, so its async work is done
            ' before the checks.
            Await OnUi(Function() Settle(Sub() RenommerCouches.Rename()))
        Finally
            ' The hook is cleared even on failure, so message boxes in other tests are not
            ' answered by it.
            MessageBox.Answer = Nothing
        End Try

        ' The prompt's text is expected to end with the duplicated name.
        Assert.EndsWith("Data", asked)
        ' Sorting the names makes the check independent of layer order: both "Data" layers are
        ' numbered and "Autre" is unchanged.
        Assert.Equal({"Autre", "Data1", "Data2"}, map.Layers.Select(Function(l) l.Name).OrderBy(Function(n) n))
    End Function

End Class
