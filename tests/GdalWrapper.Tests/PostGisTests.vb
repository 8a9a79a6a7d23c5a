Imports NetTopologySuite.Features
Imports NetTopologySuite.IO.Esri
Imports Xunit

''' <summary>
''' exportLayerToPostGIS and exportLayerFromPostGIS against the PostgreSQL (with PostGIS) of this
''' machine. The database is named by GDALWRAPPER_PG (libpq connection text), by default the local
''' database "gdalwrapper" that .ci/run creates.
''' </summary>
Public Class PostGisTests
    Implements IClassFixture(Of Wrapper)

    Private ReadOnly _wrapper As Wrapper
    ''' <summary>
    ''' The libpq connection text comes from GDALWRAPPER_PG when that variable is set. Each call
    ''' prefixes it with "PG:" so that GDAL opens it with its PostgreSQL driver.
    ''' </summary>
    Private ReadOnly _connection As String = If(Environment.GetEnvironmentVariable("GDALWRAPPER_PG"), "dbname=gdalwrapper")

    ''' <summary>
    ''' xUnit gives each test of the class the same Wrapper, so both tests write into one temporary
    ''' folder and one database.
    ''' </summary>
    Public Sub New(wrapper As Wrapper)
        _wrapper = wrapper
    End Sub

    <Fact>
    Public Sub ExportLayer_ToPostGISAndBackToShapefile()
        ' This package holds the layers "points" (three named points) and "roads".
        Dim package As String = _wrapper.GeoPackage("export.gpkg")
        Dim output As String = _wrapper.InFolder("cutover.shp")

        ' The layer the export back reads is cutover_by_machine.
        Dim toPostGis As RunResult = _wrapper.Run("exportLayerToPostGIS", package, "PG:" & _connection, "",
                                                  "-nln cutover_by_machine -overwrite -lco |DESCRIPTION=points a, b and c| points")
        ' With psql's -t and -A flags the result is a single bare row, with columns separated by
        ' "|". Three points named a, b and c therefore give "3|a,b,c".
        Dim rows As RunResult = _wrapper.Start("psql", {_connection, "-tAc", "SELECT count(*), string_agg(name, ',' ORDER BY name) FROM cutover_by_machine"})
        Dim fromPostGis As RunResult = _wrapper.Run("exportLayerFromPostGIS", "PG:" & _connection, output, "", "")

        ' All three processes run before any assertion, and each assertion's message is that
        ' process's stderr.
        Assert.True(toPostGis.ExitCode = 0, toPostGis.Errors)
        Assert.True(rows.ExitCode = 0, rows.Errors)
        Assert.Equal("3|a,b,c", rows.Output.Trim())
        Assert.True(fromPostGis.ExitCode = 0, fromPostGis.Errors)
        Dim features As Feature() = Shapefile.ReadAllFeatures(output)
        Assert.Equal({"a", "b", "c"}, features.Select(Function(f) CStr(f.Attributes("name"))).OrderBy(Function(n) n))
        ' Point a was written at longitude -71.2. It must come back through PostGIS and the
        ' shapefile unchanged to six decimal places.
        Assert.Equal(-71.2, features.Single(Function(f) CStr(f.Attributes("name")) = "a").Geometry.Coordinate.X, 6)
    End Sub

    <Fact>
    Public Sub ExportLayerFromPostGIS_ReadsTheLayerNamedAfterTheOptions()
        Dim package As String = _wrapper.GeoPackage("roads.gpkg")
        Dim output As String = _wrapper.InFolder("roads.shp")

        ' Only the "roads" layer is exported, under the name roads_by_machine.
        Dim toPostGis As RunResult = _wrapper.Run("exportLayerToPostGIS", package, "PG:" & _connection, "", "-nln roads_by_machine -overwrite roads")
        ' The extra last argument names the PostGIS layer to read back.
        Dim fromPostGis As RunResult = _wrapper.Run("exportLayerFromPostGIS", "PG:" & _connection, output, "", "", "roads_by_machine")

        Assert.True(toPostGis.ExitCode = 0, toPostGis.Errors)
        Assert.True(fromPostGis.ExitCode = 0, fromPostGis.Errors)
        Dim feature As Feature = Shapefile.ReadAllFeatures(output).Single()
        ' The single LineString comes back typed as MultiLineString.
        Assert.Equal("MultiLineString", feature.Geometry.GeometryType)
        ' The second vertex of the road, at longitude -71.3.
        Assert.Equal(-71.3, feature.Geometry.Coordinates(1).X, 6)
    End Sub
End Class
