Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.WMS
Imports ServiceWMS
Imports Xunit

''' <summary>The LIDAR gallery's jobs, on the WMS service's local replacement.</summary>
Public Class LidarTests

    ''' <summary>
    ''' Cells holding N are the grids' no-data value, so the tables below show each layer's coverage
    ''' at a glance; any such cell is expected to be left out of every polygon.
    ''' </summary>
    Private Const N As Double = WmsGrid.NoData

    <Fact>
    Public Async Function Lidar_ServiceLayersOnTheMap_SteepSlopesAndCanopyOfTheViewAsPolygons() As Task
        Dim wms = Servers.Wms()
        ' The one-cell grid gives the service a "pentes_lidar" layer; the map's WMS layer is later
        ' checked to point at that name.
        wms.Layers("pentes_lidar") = New WmsGrid With {.Wkid = 32188, .XMin = 0, .YMax = 3, .CellSize = 1, .Values = New Double(,) {{5}}}
        ' The grid has 3 rows of 4 one-metre cells from (0, 3) down, so it covers 0–4 by 0–3.
        ' Class 3 has three cells (area 3) and class 4 has four (area 4).
        wms.Layers("classes_pentes") = New WmsGrid With {.Wkid = 32188, .XMin = 0, .YMax = 3, .CellSize = 1, .Values = New Double(,) {{3, 3, N, N}, {3, 4, 4, N}, {N, N, 4, 4}}}
        ' With the 10 m minimum set below, only the three cells of 12 (area 3) and the single 15
        ' (area 1) pass; the 1, 2 and 3 cells stay out.
        wms.Layers("hauteur_canopee") = New WmsGrid With {.Wkid = 32188, .XMin = 0, .YMax = 3, .CellSize = 1, .Values = New Double(,) {{2, 12, 12, 1}, {2, 12, 15, 1}, {N, 3, 3, 3}}}
        Dim map = NewMap()
        ' The view is made to match the grids' extent exactly, so the extraction reads every cell.
        MapView.Active.ZoomTo(EnvelopeBuilderEx.CreateEnvelope(0, 0, 4, 3, Projected))
        ' A GUID-named folder keeps each run's geodatabase apart from earlier ones.
        Dim gdb = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lidar_" & Guid.NewGuid().ToString("N"), "lidar.gdb")).FullName

        Await OnUi(Async Function()
                       AddInTests.LoadedModule()
                       Dim gallery = CType(FrameworkApplication.CreatePlugIn("ArcGISPro_MeldeRio_LIDARGallery"), Gallery)
                       Dim items = FrameworkApplication.OpenGallery(gallery)
                       ' Item 0's job is expected to add the slope model's service layer, which is
                       ' checked after the UI work.
                       Await Settle(Sub() FrameworkApplication.Click(gallery, items(0)))
                       ' The extraction windows open behind the licence check, which refuses here.
                       Await Settle(Sub() FrameworkApplication.Click(gallery, items(2)))
                       Assert.Empty(Application.Current.Windows.OfType(Of WndExtractPentes)())

                       ' The licence check refuses the gallery path, so the window is built and
                       ' shown directly.
                       Dim pentes As New WndExtractPentes()
                       pentes.Show()
                       Element(Of TextBox)(pentes, "txtOutputLocation").Text = gdb
                       ' Not over a view of 200 km (1:756 000): the user is asked to zoom in.
                       MapView.Active.ZoomTo(EnvelopeBuilderEx.CreateEnvelope(0, 0, 200000, 150000, Projected))
                       Await pentes.RunAsync()
                       ' Nothing is written while the view is too wide; the same window is run
                       ' again once the view is back on the grid.
                       Assert.Empty(map.FindLayers("Pentes_fortes"))
                       MapView.Active.ZoomTo(EnvelopeBuilderEx.CreateEnvelope(0, 0, 4, 3, Projected))
                       Await pentes.RunAsync()
                       Dim canopy As New WndExtractCanopy()
                       canopy.Show()
                       Element(Of TextBox)(canopy, "txtOutputLocation").Text = gdb
                       ' The minimum height is given as text, as the user types it.
                       Element(Of TextBox)(canopy, "txtMinHeight").Text = "10"
                       Await canopy.RunAsync()
                   End Function)

        ' Single also checks that exactly one WMS layer was added, even though several jobs ran.
        Dim model = map.GetLayersAsFlattenedList().OfType(Of WMSLayer).Single()
        Assert.Equal("Modèle numérique de pentes", model.Name)
        Dim connection = CType(model.GetDataConnection(), CIMWMSServiceConnection)
        ' The layer's URL must be the add-in's WMSAddress setting, and it must name one service
        ' layer only.
        Assert.Equal({Servers.AddInSettings("WMSAddress").ToString(), "pentes_lidar"}, {connection.ServerConnection.URL, connection.LayerNames.Single()})

        ' Each class a polygon of its cells; cells without data left out.
        Dim steep = map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "Pentes_fortes")
        ' One feature per class, in the order 3 then 4.
        Assert.Equal(New Object() {3, 4}, Values(steep, "gridcode"))
        ' Areas are rounded to 6 decimals so floating-point noise from tracing cell edges does not
        ' fail the comparison.
        Assert.Equal({3.0, 4.0}, Shapes(steep).Select(Function(s) Math.Round(GeometryEngine.Instance.Area(s), 6)))
        ' From 10 m up only.
        Dim canopyLayer = map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "Hauteur_canopee")
        Assert.Equal(New Object() {12, 15}, Values(canopyLayer, "gridcode"))
        Assert.Equal({3.0, 1.0}, Shapes(canopyLayer).Select(Function(s) Math.Round(GeometryEngine.Instance.Area(s), 6)))

        ' A service that does not answer fails the extraction, and no layer is added.
        Dim down As New WmsLayerDefinition("LIDAR", "x", "http://localhost:9/wms", {"classes_pentes"})
        ' The extraction is called directly with the view's extent and the output "autre"; a
        ' failing service must surface as an ApplicationException.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() WmsManager.ExtractToLayerAsync(down, MapView.Active.Extent, Nothing, gdb, "autre"))
        ' A failed extraction must leave no partial layer behind.
        Assert.Empty(map.FindLayers("autre"))
    End Function

End Class
