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
                       Dim wnd = ClickGalleryItem(Of GPX.WndImportGpx)("ArcGISPro_MeldeRio_GarminGallery", 1)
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

End Class
