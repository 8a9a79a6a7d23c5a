Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGISPro_MeldeRio.GSFLOG
Imports Xunit

''' <summary>The field program's basemap, from the gallery item to the .basemap file (vector tiles).</summary>
Public Class BasemapTests

    <Fact>
    Public Async Function CreateBasemap_LocalCopy_VectorTilesWithTheBasemapMetadata() As Task
        Dim map = NewMap()
        ' Two stands about 71.5° west, 46.8° north, in the map's NAD83 / MTM zone 8 coordinates.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("NOM", FieldType.String, 20)}, Square(457000, 5184000, 500), Square(458000, 5185000, 500))
        SetValues(stands, "NOM", "A", "B")
        Dim output = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "basemap_" & Guid.NewGuid().ToString("N"))).FullName

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExportGSFLOG)("ArcGISPro_MeldeRio_VALVOBEXLogGallery", 0)
                       ' Item 0 of the log gallery opens the export window set to the GsflogMap
                       ' file type.
                       Assert.Equal(PortailVALVOBEX.FTPManager.FileType.GsflogMap, wnd.FileType)
                       Assert.True(wnd.ListOfLayers.Single().IsExported)
                       Element(Of TextBox)(wnd, "txtName").Text = "Secteur nord"
                       Element(Of TextBox)(wnd, "txtOutput").Text = output
                       Element(Of CheckBox)(wnd, "chkLocalOnly").IsChecked = True
                       ' RunAsync is awaited directly rather than clicking OK, so the job has
                       ' finished before the file is opened.
                       Await wnd.RunAsync()
                   End Function)

        ' The output name is txtName plus .basemap. The file is an SQLite database with metadata
        ' and tiles tables.
        Dim basemap = IO.Path.Combine(output, "Secteur nord.basemap")
        Dim metadata As New Dictionary(Of String, String)
        Using connection As New SQLiteConnection("Data Source=" & basemap)
            connection.Open()
            Using command As New SQLiteCommand("SELECT name, value FROM metadata", connection), reader = command.ExecuteReader()
                While reader.Read()
                    ' The name and value rows become a dictionary; a repeated name would keep its
                    ' last value.
                    metadata(reader.GetString(0)) = reader.GetString(1)
                End While
            End Using
            Using command As New SQLiteCommand("SELECT count(*) FROM tiles", connection)
                ' At least one tile row must have been written.
                Assert.True(CLng(command.ExecuteScalar()) > 0)
            End Using
        End Using
        Assert.Equal("Secteur nord", metadata("name"))
        ' The bounds in longitude and latitude (WGS 84).
        Dim bounds = metadata("bounds").Split(","c).Select(Function(b) Double.Parse(b, Globalization.CultureInfo.InvariantCulture)).ToList()
        ' The bounds list starts with the minimum longitude and latitude, and the ranges are wide
        ' enough to hold both squares after reprojection.
        Assert.InRange(bounds(0), -72.0, -71.0)
        Assert.InRange(bounds(1), 46.0, 47.5)
        Assert.True(metadata.ContainsKey("date"))

        ' The same basemap is not written twice in one place.
        Dim again As New ExportGSFLOGTask("Secteur nord", output, New List(Of GSFNAV.Android.AndroidLayer) From {New GSFNAV.Android.AndroidLayer(True, stands, False, True)}, Nothing, False, Nothing, map, True)
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() again.Execute())
    End Function

End Class
