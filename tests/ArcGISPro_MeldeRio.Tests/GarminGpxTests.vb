Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports Xunit

''' <summary>The Garmin gallery's jobs: GPX import, IMG map, IMG transfer to a GPS.</summary>
Public Class GarminGpxTests

    ''' <summary>
    ''' A GPX 1.1 document with one waypoint and one track of three points, each one minute apart.
    ''' The tests edit it by string replacement, so the waypoint element must stay written exactly
    ''' as here for those replacements to match.
    ''' </summary>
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
        ' The output is an empty polyline feature class in WGS84, the system GPX coordinates use.
        ' X and Y therefore read back as the file's longitudes and latitudes.
        Dim lines = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("traces", GeometryType.Polyline, SpatialReferences.WGS84, New List(Of Field)), map)
        ' The time-zone test in this class writes the same content to this same path before using
        ' it.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "sortie.gpx")
        File.WriteAllText(path, Gpx)

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of GPX.WndImportGpx)("ArcGISPro_MeldeRio_GarminGallery", 1)
                       ' Files go into the list box directly, not through a file dialog.
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(path)
                       Element(Of RadioButton)(wnd, "radTrack").IsChecked = True
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = lines
                       ' With local time off, times are kept exactly as written in the file.
                       Element(Of CheckBox)(wnd, "chkLocalTime").IsChecked = False
                       Await wnd.RunAsync()
                   End Function)

        ' The track's three points become one line, named after the track.
        Assert.Equal(New Object() {"Sentier"}, Values(lines, "Ident"))
        ' The line takes the time of its first track point, written as year, month and day
        ' separated by spaces, then the clock time.
        Assert.Equal(New Object() {"2021 06 14 08:30:05"}, Values(lines, "Time"))
        Dim line = CType(Shapes(lines).Single(), Polyline)
        Assert.Equal(3, line.PointCount)
        ' The middle point's X of -71.22 is that point's longitude. It shows that the points keep
        ' their file order and that X holds the longitude.
        Assert.Equal(-71.22, line.Points(1).X)
    End Function

    <Fact>
    Public Async Function GpxImport_WaypointsAsALine_AFileWithoutWaypointsIsSkipped() As Task
        Dim map = NewMap()
        Dim lines = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("reperes", GeometryType.Polyline, SpatialReferences.WGS84, New List(Of Field)), map)
        Dim tracksOnly = IO.Path.Combine(IO.Path.GetTempPath(), "traces_seules.gpx")
        ' Removing the only waypoint leaves a file with tracks only, which the test expects to add
        ' nothing.
        File.WriteAllText(tracksOnly, Gpx.Replace("<wpt lat=""46.80"" lon=""-71.20""><name>Camp</name><cmt>base</cmt><sym>Flag</sym></wpt>", ""))
        Dim waypoints = IO.Path.Combine(IO.Path.GetTempPath(), "reperes.gpx")
        ' Appends a second waypoint, Lac, after Camp, so this file has two waypoints.
        File.WriteAllText(waypoints, Gpx.Replace("</wpt>", "</wpt><wpt lat=""46.90"" lon=""-71.30""><name>Lac</name></wpt>"))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of GPX.WndImportGpx)("ArcGISPro_MeldeRio_GarminGallery", 1)
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(tracksOnly)
                       Element(Of ListBox)(wnd, "lstFiles").Items.Add(waypoints)
                       Element(Of RadioButton)(wnd, "radWaypoint").IsChecked = True
                       Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = lines
                       Await wnd.RunAsync()
                   End Function)

        ' Both waypoints of the one file become a single line named after its first waypoint,
        ' Camp. The tracks-only file adds no feature.
        Assert.Equal(New Object() {"Camp"}, Values(lines, "Ident"))
        ' The line runs through the two waypoints, Camp and Lac.
        Assert.Equal(2, CType(Shapes(lines).Single(), Polyline).PointCount)
    End Function

    <Fact>
    Public Async Function GpxImport_UtcTimesOutsideUtc_KeptAsWrittenOrConvertedToLocalTimeWhenAsked() As Task
        ' TZ is saved before being changed and restored in Finally. ClearCachedData drops the
        ' cached local zone so each change is read again.
        Dim zone = Environment.GetEnvironmentVariable("TZ")
        Environment.SetEnvironmentVariable("TZ", "America/Toronto")
        TimeZoneInfo.ClearCachedData()
        Try
            Dim map = NewMap()
            Dim asWritten = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("utc", GeometryType.Polyline, SpatialReferences.WGS84, New List(Of Field)), map)
            Dim local = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("locale", GeometryType.Polyline, SpatialReferences.WGS84, New List(Of Field)), map)
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "sortie.gpx")
            File.WriteAllText(path, Gpx)

            Await OnUi(Async Function()
                           ' The same file is imported twice, once into each layer, with local
                           ' time switched on only for the second layer.
                           For Each output In {asWritten, local}
                               Dim wnd = Await ClickGalleryItem(Of GPX.WndImportGpx)("ArcGISPro_MeldeRio_GarminGallery", 1)
                               Element(Of ListBox)(wnd, "lstFiles").Items.Add(path)
                               Element(Of RadioButton)(wnd, "radTrack").IsChecked = True
                               Element(Of ComboBox)(wnd, "cboOutput").SelectedItem = output
                               Element(Of CheckBox)(wnd, "chkLocalTime").IsChecked = output Is local
                               Await wnd.RunAsync()
                               wnd.Close()
                           Next
                       End Function)

            Assert.Equal(New Object() {"2021 06 14 08:30:05"}, Values(asWritten, "Time"))
            ' 08:30:05 UTC becomes 04:30:05 in the Toronto zone, four hours behind UTC at that
            ' instant, while the other layer keeps the written time.
            Assert.Equal(New Object() {"2021 06 14 04:30:05"}, Values(local, "Time"))
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Function

    <Fact>
    Public Async Function GarminImg_LayersWrittenAsShapefiles_CompiledIntoTheImgWithLabelsAndTypes() As Task
        Dim map = NewMap()
        ' Both layers carry Label and Type fields. The line's Type is never set, so its type must
        ' come from elsewhere.
        Dim garminFields = {New Field("Label", FieldType.String, 50), New Field("Type", FieldType.String, 10)}
        ' Pts given two numbers yields one point, which Single takes.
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

        ' The single .img file in the output folder is read as text lines, so the assertions find
        ' their entries by section header.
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

    <Fact>
    Public Async Function TransferImg_TheDroppedImgFilesIntoTheGarminFolderOfTheGps() As Task
        NewMap()
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "gps_" & Guid.NewGuid().ToString("N"))).FullName
        Dim storage = Directory.CreateDirectory(IO.Path.Combine(folder, "appareils", "GPSMAP", "Stockage interne")).FullName
        ' PORTABLE_DEVICES_ROOT points the transfer at the folder tree built here. That tree holds
        ' a device GPSMAP with a storage named Stockage interne, and the copies are expected in
        ' its Garmin folder.
        Environment.SetEnvironmentVariable("PORTABLE_DEVICES_ROOT", IO.Path.Combine(folder, "appareils"))
        Dim imgs = {"nord.img", "sud.img"}.Select(Function(n) IO.Path.Combine(folder, n)).ToList()
        imgs.ForEach(Sub(i) File.WriteAllText(i, "img"))

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of Garmin.WndTransferImg)("ArcGISPro_MeldeRio_GarminGallery", 2)
                       ' Dropping the paths on the list fills the window's Files in the same
                       ' order.
                       ArcGIS.Desktop.Framework.FrameworkApplication.Drop(Element(Of ListBox)(wnd, "lstFiles"), imgs.ToArray())
                       Assert.Equal(imgs, wnd.Files)
                       Await wnd.RunAsync()
                       ' Sent again: the GPS already holds maps of these names, nothing is copied over them.
                       File.WriteAllText(imgs(0), "autre")
                       Await wnd.RunAsync()
                   End Function)

        ' After two runs each name appears once in the Garmin folder, sorted here so the order of
        ' the listing does not matter.
        Assert.Equal({"nord.img", "sud.img"}, Directory.GetFiles(IO.Path.Combine(storage, "Garmin")).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(f) f))
        Assert.Equal("img", File.ReadAllText(IO.Path.Combine(storage, "Garmin", "nord.img")))
    End Function

End Class
