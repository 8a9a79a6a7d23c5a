Imports System.Data.SQLite
Imports NetTopologySuite.Features
Imports NetTopologySuite.IO.Esri
Imports Xunit

''' <summary>
''' The vector tasks of GdalWrapper.exe: buildMVT and convertToShp, and the answers to bad arguments.
''' </summary>
Public Class VectorTasksTests
    Implements IClassFixture(Of Wrapper)

    Private ReadOnly _wrapper As Wrapper

    Public Sub New(wrapper As Wrapper)
        _wrapper = wrapper
    End Sub

    <Fact>
    Public Sub BuildMVT_TilesEveryLayerOfThePackageOrTheNamedOne()
        ' This package holds the layers "points" and "roads".
        Dim package As String = _wrapper.GeoPackage("layers.gpkg")
        Dim allLayers As String = _wrapper.InFolder("all.mbtiles")
        Dim roadsOnly As String = _wrapper.InFolder("roads.mbtiles")

        ' The add-in's call: the package path again as layer name, and a deepest level.
        Dim result As RunResult = _wrapper.Run("buildMVT", package, package, allLayers, "6")
        ' Only "roads" is named, and no deepest level is given.
        Dim named As RunResult = _wrapper.Run("buildMVT", package, "roads", roadsOnly)

        Assert.True(result.ExitCode = 0, result.Errors)
        ' One line as each layer starts and one at the end: the add-in counts them as steps.
        Assert.Equal({"points", "roads", allLayers}, result.OutputLines)
        Assert.Equal("6", Wrapper.Sql(allLayers, "SELECT value FROM metadata WHERE name='maxzoom'").Single())
        ' "pbf" marks the tiles as vector tiles rather than images.
        Assert.Equal("pbf", Wrapper.Sql(allLayers, "SELECT value FROM metadata WHERE name='format'").Single())
        ' Levels 0 to 6 inclusive, matching the maxzoom of 6 passed in.
        Assert.Equal(Enumerable.Range(0, 7), Wrapper.Sql(allLayers, "SELECT DISTINCT zoom_level FROM tiles ORDER BY 1").Select(Function(z) CInt(z)))
        ' The json metadata lists each vector layer under "id".
        Dim json As String = Wrapper.Sql(allLayers, "SELECT value FROM metadata WHERE name='json'").Single()
        Assert.Contains("""id"":""points""", json)
        Assert.Contains("""id"":""roads""", json)
        Assert.True(named.ExitCode = 0, named.Errors)
        Dim namedJson As String = Wrapper.Sql(roadsOnly, "SELECT value FROM metadata WHERE name='json'").Single()
        Assert.Contains("""id"":""roads""", namedJson)
        ' A named layer keeps the others out of the package.
        Assert.DoesNotContain("""id"":""points""", namedJson)
    End Sub

    <Fact>
    Public Sub ConvertToShp_LogDatabase_WritesProjectedPointsWithTheirAttributes()
        Dim input As String = _wrapper.InFolder("machine.gsflogdb")
        ' The third row has a NULL longitude and the second a NULL operator. Only the row without
        ' a position is missing from the two features asserted below.
        CreateTable(input, "CREATE TABLE Shakes (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, Longitude REAL, Latitude REAL, Operator TEXT)",
                    "INSERT INTO Shakes VALUES ('M1', 'Abatteuse', '2024-05-01 10:00:00', -75.0, 45.0, 'Paul')",
                    "INSERT INTO Shakes VALUES ('M1', 'Abatteuse', '2024-05-01 10:00:10', -75.001, 45.001, NULL)",
                    "INSERT INTO Shakes VALUES ('M1', 'Abatteuse', '2024-05-01 10:00:20', NULL, 45.0, 'Paul')")
        Dim output As String = _wrapper.InFolder("shakes.shp")

        ' The EPSG code is passed as bare digits, the only form accepted (see the bad-argument
        ' test).
        Dim result As RunResult = _wrapper.Run("convertToShp", input, "32618", output)

        Assert.True(result.ExitCode = 0, result.Errors)
        ' The .prj written beside the shapefile names UTM zone 18N.
        Assert.Contains("PROJCS[""WGS_1984_UTM_Zone_18N""", IO.File.ReadAllText(Path.ChangeExtension(output, ".prj")))
        Dim features As Feature() = Shapefile.ReadAllFeatures(output)
        Assert.Equal(2, features.Length)
        ' -75°, 45° lies on zone 18's central meridian.
        Assert.Equal(500000, features(0).Geometry.Coordinate.X, 1)
        ' The northing of latitude 45° in zone 18, checked to 0.1 m.
        Assert.Equal(4982950.4, features(0).Geometry.Coordinate.Y, 1)
        ' X_coord and Y_coord keep the original longitude and latitude, while the geometry is
        ' projected.
        Assert.Equal(-75.0, CDbl(features(0).Attributes("X_coord")), 6)
        Assert.Equal(45.0, CDbl(features(0).Attributes("Y_coord")), 6)
        ' The TimeStamp is rewritten with spaces between year, month and day. Date_ keeps the day
        ' only, and Time_ adds the clock time.
        Assert.Equal("2024 05 01", features(0).Attributes("Date_"))
        Assert.Equal("2024 05 01 10:00:00", features(0).Attributes("Time_"))
        Assert.Equal("Abatteuse", features(0).Attributes("Machine"))
        Assert.Equal("Paul", features(0).Attributes("Operator"))
        ' The second fix is 0.001° west of the central meridian, so its easting is below 500000.
        Assert.True(features(1).Geometry.Coordinate.X < 500000)
    End Sub

    <Fact>
    Public Sub ConvertToShp_Tracklog_ReprojectsEachRowFromItsOwnCode()
        Dim input As String = _wrapper.InFolder("track.geogsf")
        ' Each row carries its own wkid in valvobex_prj_wkid. Only two features come out: the
        ' second row, whose Time_ is in a different format, is absent.
        CreateTable(input, "CREATE TABLE Tracklog (Machine TEXT, Machine_ID TEXT, X_coord REAL, Y_coord REAL, Time_ TEXT, valvobex_prj_wkid INTEGER)",
                    "INSERT INTO Tracklog VALUES ('Abatteuse 2;Jean;Marc', 'M2', 500000, 4982950.4, '2024 05 01 10:00:00', 32618)",
                    "INSERT INTO Tracklog VALUES ('Abatteuse 2', 'M2', 500000, 4982950.4, '01/05/2024 10:00', 32618)",
                    "INSERT INTO Tracklog VALUES ('Porteur', 'M3', -71.2, 46.8, '2024 05 01 11:00:00', 4326)")
        Dim output As String = _wrapper.InFolder("track.shp")

        ' The output system is 32198, whatever the rows' own codes are.
        Dim result As RunResult = _wrapper.Run("convertToShp", input, "32198", output)

        Assert.True(result.ExitCode = 0, result.Errors)
        Assert.Contains("PROJCS[""NAD_1983_Quebec_Lambert""", IO.File.ReadAllText(Path.ChangeExtension(output, ".prj")))
        Dim features As Feature() = Shapefile.ReadAllFeatures(output)
        Assert.Equal(2, features.Length)
        ' X_coord and Y_coord become longitude and latitude. Easting 500000 and northing 4982950.4
        ' in 32618 are -75°, 45°, as in the previous test.
        Assert.Equal(-75.0, CDbl(features(0).Attributes("X_coord")), 5)
        Assert.Equal(45.0, CDbl(features(0).Attributes("Y_coord")), 5)
        ' The Machine text is split on ";". The first part stays as the machine name and the last
        ' part becomes Operator.
        Assert.Equal("Abatteuse 2", features(0).Attributes("Machine"))
        Assert.Equal("Marc", features(0).Attributes("Operator"))
        ' Projected coordinates are checked to within half a metre.
        Assert.Equal(-512911.5, features(0).Geometry.Coordinate.X, 0.5)
        Assert.Equal(134807.1, features(0).Geometry.Coordinate.Y, 0.5)
        Assert.Equal("Porteur", features(1).Attributes("Machine"))
        ' The 4326 row is read as longitude -71.2 and latitude 46.8 before it is projected.
        Assert.Equal(-205749.4, features(1).Geometry.Coordinate.X, 0.5)
        Assert.Equal(315495.6, features(1).Geometry.Coordinate.Y, 0.5)
    End Sub

    <Fact>
    Public Sub BadArguments_UnknownTaskDoesNothingAndBadEpsgFails()
        Dim input As String = _wrapper.InFolder("args.gsflogdb")
        CreateTable(input, "CREATE TABLE Shakes (MachineID TEXT, MachineName TEXT, TimeStamp DATETIME, Longitude REAL, Latitude REAL, Operator TEXT)",
                    "INSERT INTO Shakes VALUES ('M1', 'Abatteuse', '2024-05-01 10:00:00', -75.0, 45.0, 'Paul')")
        Dim output As String = _wrapper.InFolder("bad.shp")

        ' An unknown task name exits with 0 and prints nothing on either stream.
        Dim unknown As RunResult = _wrapper.Run("buildSomething", input)
        ' The "EPSG:" prefix is refused; only the bare number is accepted.
        Dim badEpsg As RunResult = _wrapper.Run("convertToShp", input, "EPSG:32618", output)

        Assert.Equal(0, unknown.ExitCode)
        Assert.Equal("", unknown.Output & unknown.Errors)
        Assert.Equal(1, badEpsg.ExitCode)
        Assert.StartsWith("invalid epsg format, expected format is 32198, 32187, etc...", badEpsg.Errors)
        ' A failed run writes no shapefile.
        Assert.False(IO.File.Exists(output))
    End Sub

    ''' <summary>
    ''' Runs each statement in order on one connection. Opening creates the SQLite file when it does
    ''' not exist, so a table can be made in a new input file.
    ''' </summary>
    Private Shared Sub CreateTable(file As String, ParamArray statements As String())
        Using connection As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = file}.ToString())
            connection.Open()
            For Each statement As String In statements
                Using command As New SQLiteCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Class
