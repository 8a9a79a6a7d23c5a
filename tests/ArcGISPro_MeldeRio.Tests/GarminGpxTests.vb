Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports Xunit

''' <summary>The Garmin gallery's jobs: GPX import, IMG map.</summary>
Public Class GarminGpxTests

    Private Const Gpx As String = "<?xml version=""1.0""?>
<gpx version=""1.1"" creator=""test"" xmlns=""http://www.topografix.com/GPX/1/1"">
  <wpt lat=""46.80"" lon=""-71.20""><name>Camp</name><cmt>base</cmt><sym>Flag</sym></wpt>
  <trk><name>Sentier</name><trkseg>
    <trkpt lat=""46.81"" lon=""-71.21""><time>2021-06-14T08:30:05Z</time></trkpt>
    <trkpt lat=""46.82"" lon=""-71.22""><time>2021-06-14T08:31:05Z</time></trkpt>
    <trkpt lat=""46.83"" lon=""-71.21""><time>2021-06-14T08:32:05Z</time></trkpt>
  </trkseg></trk>
</gpx>"

    <Fact>
    Public Async Function GpxImport_TracksOfTheFile_BecomeLinesWithTheirNameAndTime() As Task
        Dim map = NewMap()
        Dim lines = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("traces", GeometryType.Polyline, SpatialReferences.WGS84, New List(Of Field)), map)
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "sortie.gpx")
        File.WriteAllText(path, Gpx)

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of GPX.WndImportGpx)("ArcGISPro_MeldeRio_GarminGallery", 1)
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(path)
                       Element(Of RadioButton)(wnd, "radTrack").IsChecked = True
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = lines
                       Element(Of CheckBox)(wnd, "chkLocalTime").IsChecked = False
                       Await wnd.RunAsync()
                   End Function)

        Assert.Equal(New Object() {"Sentier"}, Values(lines, "Ident"))
        Assert.Equal(New Object() {"2021 06 14 08:30:05"}, Values(lines, "Time"))
        Dim line = CType(Shapes(lines).Single(), Polyline)
        Assert.Equal(3, line.PointCount)
        Assert.Equal(-71.22, line.Points(1).X)
    End Function

    <Fact>
    Public Async Function GarminImg_LayersWrittenAsShapefiles_CompiledIntoTheImgWithLabelsAndTypes() As Task
        Dim map = NewMap()
        Dim garminFields = {New Field("Label", FieldType.String, 50), New Field("Type", FieldType.String, 10)}
        Dim points = AddLayer(map, "camps", GeometryType.Point, garminFields, Pts(100, 200).Single(), Pts(300, 400).Single())
        SetValues(points, "Label", "Camp nord", "Camp sud")
        SetValues(points, "Type", "0x2b00", "0x2b01")
        Dim lines = AddLayer(map, "chemins", GeometryType.Polyline, garminFields, PolylineBuilderEx.CreatePolyline(Pts(0, 0, 50, 50), Projected))
        SetValues(lines, "Label", "Chemin")
        Dim output = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "img_" & Guid.NewGuid().ToString("N"))).FullName

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of Garmin.WndImgGarmin)("ArcGISPro_MeldeRio_GarminGallery", 0)
                       Element(Of ComboBox)(wnd, "cboPoints").SelectedItem = points
                       Element(Of ComboBox)(wnd, "cboLines").SelectedItem = lines
                       Element(Of TextBox)(wnd, "txtMapName").Text = "Forêt"
                       Element(Of TextBox)(wnd, "txtOutput").Text = output
                       Element(Of CheckBox)(wnd, "chkUseType").IsChecked = True
                       Await wnd.RunAsync()
                   End Function)

        Dim img = File.ReadAllLines(Directory.GetFiles(output, "*.img").Single())
        Assert.Contains("Name=Forêt", img)
        ' The points take the types of their Type field, the line (no type given) its layer's.
        Assert.Equal({"Type=0x2b00", "Label=Camp nord", "Data0=(200,100)"}, img.SkipWhile(Function(l) l <> "[POI]").Skip(1).Take(3))
        Assert.Equal({"Type=0x40", "Label=Chemin", "Data0=(0,0),(50,50)"}, img.SkipWhile(Function(l) l <> "[POLYLINE]").Skip(1).Take(3))

        ' What the compiler tells on its error output fails the task.
        Dim missing As New Garmin.ImgFileCreateTask(IO.Path.Combine(output, "autre.img"), IO.Path.Combine(output, "absent.mp"), "1", "Autre", False, Nothing)
        Dim failure = Await Assert.ThrowsAnyAsync(Of Exception)(Function() missing.Execute())
        Assert.Contains("absent.mp", failure.Message)
    End Function

End Class
