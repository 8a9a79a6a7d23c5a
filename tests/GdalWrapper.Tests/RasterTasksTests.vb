Imports System.Drawing
Imports Xunit

''' <summary>
''' The raster tasks of GdalWrapper.exe: buildPyramids, validateFiles, buildTiles.
''' </summary>
Public Class RasterTasksTests
    Implements IClassFixture(Of Wrapper)

    ''' <summary>
    ''' Half the width of the square Web Mercator world in metres. At zoom z one tile spans 2 × this
    ''' / 2^z metres.
    ''' </summary>
    Private Const WebMercatorHalf As Double = 20037508.342789244
    Private ReadOnly _wrapper As Wrapper

    Public Sub New(wrapper As Wrapper)
        _wrapper = wrapper
    End Sub

    <Fact>
    Public Sub BuildPyramids_WritesFourOverviewsAndPrintsProgressToHundred()
        ' A 600 × 600 pixel single-colour raster. The four extent numbers are upper-left x and y,
        ' then lower-right x and y, in EPSG:3857.
        Dim raster As String = _wrapper.GeoTiff("pyramids.tif", 600, 200, 30, 30, -8000000, 5700000, -7990000, 5690000)

        ' The path carries quote characters of its own. Start escapes them, so buildPyramids
        ' receives the path with those quotes still around it.
        Dim result As RunResult = _wrapper.Run("buildPyramids", """" & raster & """")

        Assert.Equal(0, result.ExitCode)
        ' The last line of output is the progress figure, which ends at 100.
        Assert.Equal("100", result.OutputLines.Last())
        Dim info As RunResult = _wrapper.Start("gdalinfo", {raster})
        ' gdalinfo output is split on LF only; Trim removes any CR left at the end of a line and
        ' the leading indentation.
        Dim overviews As String = info.Output.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.Trim().StartsWith("Overviews:"))
        ' Halving 600 four times gives 300, 150, 75 and 37.5, and the last one is written as 38.
        Assert.Equal("Overviews: 300x300, 150x150, 75x75, 38x38", overviews.Trim())
    End Sub

    <Fact>
    Public Sub ValidateFiles_ListsOnlyTheFilesWithoutProjection()
        Dim georeferenced As String = _wrapper.GeoTiff("geo.tif", 50, 1, 2, 3, -8000000, 5700000, -7990000, 5690000)
        ' No extent is given, so gdal_create writes this file without -a_srs or -a_ullr.
        Dim plain As String = _wrapper.GeoTiff("plain.tif", 50, 1, 2, 3)

        ' Several inputs are passed as one argument, joined with "|".
        Dim failed As RunResult = _wrapper.Run("validateFiles", georeferenced & "|" & plain)
        Dim passed As RunResult = _wrapper.Run("validateFiles", georeferenced)

        Assert.Equal(1, failed.ExitCode)
        ' Split on both CRLF and LF, so each line of stderr is read whole whichever ending is
        ' used.
        Dim lines As String() = failed.Errors.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal("ERROR GEOREFERENCE", lines(0))
        ' After the header line, stderr lists the path of each file that has no georeferencing.
        Assert.Equal(plain, lines(1))
        Assert.DoesNotContain(georeferenced, failed.Errors)
        Assert.Equal(0, passed.ExitCode)
        Assert.Equal("", passed.Errors)
    End Sub

    <Fact>
    Public Sub BuildTiles_MergesSeparateGroupsIntoOnePackageWithEveryLevel()
        ' a and b overlap (one group, b drawn over a); c lies apart, coarser, so its package stops
        ' one level lower and gets its last level from the upsampling step.
        Dim a As String = _wrapper.GeoTiff("a.tif", 600, 220, 20, 20, -8000000, 5700000, -7990000, 5690000)
        ' b starts 5000 m inside a on both axes. The two overlap from x -7995000 to -7990000 and
        ' from y 5695000 to 5690000.
        Dim b As String = _wrapper.GeoTiff("b.tif", 600, 20, 20, 220, -7995000, 5695000, -7985000, 5685000)
        ' c is 100 pixels over 5000 m, about 50 m a pixel. a and b are 600 pixels over 10000 m,
        ' about 16.7 m a pixel.
        Dim c As String = _wrapper.GeoTiff("c.tif", 100, 20, 220, 20, -7900000, 5700000, -7895000, 5695000)
        Dim output As String = _wrapper.InFolder("tiles.mbtiles")

        ' All three rasters go in as one "|"-joined argument and come out as a single MBTiles
        ' file.
        Dim result As RunResult = _wrapper.Run("buildTiles", a & "|" & b & "|" & c, output)

        Assert.True(result.ExitCode = 0, result.Errors)
        Dim maxZoom As Integer = Integer.Parse(Wrapper.Sql(output, "SELECT value FROM metadata WHERE name='maxzoom'").Single())
        Dim levels As List(Of Object) = Wrapper.Sql(output, "SELECT DISTINCT zoom_level FROM tiles ORDER BY zoom_level")
        ' Every level from 0 up to maxzoom must have tiles, with no gap.
        Assert.Equal(Enumerable.Range(0, maxZoom + 1), levels.Select(Function(l) CInt(l)))
        Assert.Equal(13, maxZoom)
        ' Level 0 is the single world tile.
        Assert.Equal(1L, Wrapper.Sql(output, "SELECT count(*) FROM tiles WHERE zoom_level=0").Single())
        ' At the deepest level: a's own part red, b's blue, c's (upsampled) green.
        AssertColourAt(output, maxZoom, -7998000, 5698000, Color.FromArgb(220, 20, 20))
        ' x -7987000 lies past a's right edge at -7990000, so only b covers this point.
        AssertColourAt(output, maxZoom, -7987000, 5687000, Color.FromArgb(20, 20, 220))
        AssertColourAt(output, maxZoom, -7897500, 5697500, Color.FromArgb(20, 220, 20))
        ' c still shows at level 9, below the levels its upsampled step fills.
        AssertColourAt(output, 9, -7897500, 5697500, Color.FromArgb(20, 220, 20))
    End Sub

    <Fact>
    Public Sub BuildTiles_SinglePdf_IsRenderedAt300DpiStraightIntoThePackage()
        Dim raster As String = _wrapper.GeoTiff("map.tif", 600, 220, 20, 20, -8000000, 5700000, -7990000, 5690000)
        Dim pdf As String = _wrapper.InFolder("map.pdf")
        ' The test PDF is made from a georeferenced raster, so buildTiles receives a PDF with a
        ' location.
        _wrapper.Tool("gdal_translate", "-q", "-of", "PDF", raster, pdf)
        Dim output As String = _wrapper.InFolder("map.mbtiles")

        Dim result As RunResult = _wrapper.Run("buildTiles", pdf, output)

        Assert.True(result.ExitCode = 0, result.Errors)
        ' At GDAL's default 150 dpi the page would stop at level 13.
        Assert.Equal("15", Wrapper.Sql(output, "SELECT value FROM metadata WHERE name='maxzoom'").Single())
        ' Levels 0 to 15 inclusive, which is 16 levels with none missing.
        Assert.Equal(Enumerable.Range(0, 16), Wrapper.Sql(output, "SELECT DISTINCT zoom_level FROM tiles ORDER BY 1").Select(Function(z) CInt(z)))
    End Sub

    ''' <summary>Reads the pixel at a Web Mercator point from the package's tile at that level (TMS rows).</summary>
    Private Shared Sub AssertColourAt(mbtiles As String, zoom As Integer, x As Double, y As Double, expected As Color)
        ' At zoom 13 this is 40075016.69 / 8192 ≈ 4891.97 m.
        Dim tileSize As Double = 2 * WebMercatorHalf / (1 << zoom)
        ' The column counts tiles from the world's west edge. For x -7998000 at zoom 13:
        ' 12039508.34 / 4891.97 ≈ 2461.08, which gives column 2461.
        Dim column As Integer = CInt(Math.Floor((x + WebMercatorHalf) / tileSize))
        ' The row counts tiles downward from the north edge, as in XYZ tiling.
        Dim rowFromTop As Integer = CInt(Math.Floor((WebMercatorHalf - y) / tileSize))
        ' MBTiles numbers rows from the bottom (TMS), so the row from the top is flipped to 2^zoom
        ' − 1 − rowFromTop.
        Dim rows As List(Of Object) = Wrapper.Sql(mbtiles, $"SELECT tile_data FROM tiles WHERE zoom_level={zoom} AND tile_column={column} AND tile_row={(1 << zoom) - 1 - rowFromTop}")
        Assert.Single(rows)
        ' tile_data holds the encoded image bytes, which Bitmap decodes.
        Using stream As New MemoryStream(DirectCast(rows.Single(), Byte()))
            Using tile As New Bitmap(stream)
                ' The pixel inside the 256-pixel tile is the fractional part of the tile position
                ' times 256. Column 2461.076 gives px 19.
                Dim px As Integer = CInt(Math.Floor(((x + WebMercatorHalf) / tileSize - column) * 256))
                Dim py As Integer = CInt(Math.Floor(((WebMercatorHalf - y) / tileSize - rowFromTop) * 256))
                Dim actual As Color = tile.GetPixel(px, py)
                ' Each channel may differ by less than 40. Alpha must exceed 200, so a transparent
                ' pixel never passes.
                Assert.True(Math.Abs(actual.R - expected.R) < 40 AndAlso Math.Abs(actual.G - expected.G) < 40 AndAlso
                            Math.Abs(actual.B - expected.B) < 40 AndAlso actual.A > 200,
                            $"level {zoom}: expected {expected} but found {actual}")
            End Using
        End Using
    End Sub
End Class
