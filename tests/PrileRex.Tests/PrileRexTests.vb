Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio
Imports Newtonsoft.Json.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The command line as a user runs it, which ends at the licence check (the licence server's
''' stand-in refuses), and its three exports run headless behind the check, as Run.Execute calls
''' them once the check has passed.
''' </summary>
Public Class PrileRexTests

    Private Shared ReadOnly Projected As SpatialReference = SpatialReferenceBuilder.CreateSpatialReference(32188)

    <Fact>
    Public Sub Program_LicenceNotPassed_PrintsTheCheckAndEnds_NoExport()
        Dim out = NewFolder()

        Dim program = RunProgram("WINDOWS_MAP", Path.Combine(out, "projet.aprx"), out, "Carte")

        ' The host's start loads no add-in, so nothing has initialised the licence manager: its
        ' check throws, and the run prints the error and its closing line only.
        Assert.Equal(0, program.ExitCode)
        Assert.Equal({"Le gestionnaire de licence doit être initialisé", "Operation completed."}, program.Lines)
        Assert.Empty(Directory.GetFileSystemEntries(out))
    End Sub

    <Fact>
    Public Async Function WindowsMap_WritesTheMapFolder_NavAndLastPosition() As Task
        Dim out = NewFolder()
        OpenProjectBehindTheCheck(out)

        Await Run.CreationCarteVALVOBEXNavWindows(out, "Carte")

        Dim folder = Path.Combine(out, "Carte")
        Assert.True(File.Exists(Path.Combine(folder, "Carte.nav")))
        Assert.Equal({"150", "250"}, File.ReadAllLines(Path.Combine(folder, "LastPosi.valvobex")))
        ' Every feature layer of the first map is in the cache: one table for each shape type.
        Using connection As New SQLiteConnection($"Data Source={Path.Combine(folder, "MobileCache.db")}")
            connection.Open()
            Using command As New SQLiteCommand("SELECT shape_type, feature_count FROM Layers ORDER BY shape_type", connection), reader = command.ExecuteReader()
                Dim layers As New List(Of String)
                While reader.Read()
                    layers.Add($"{reader.GetInt64(0)}:{reader.GetInt64(1)}")
                End While
                Assert.Equal({"1:1", "3:1", "5:1"}, layers)
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function AndroidMap_WritesNavAndEditableGeodatabase() As Task
        Dim out = NewFolder()
        OpenProjectBehindTheCheck(out)

        Await Run.CreationCarteVALVOBEXNavAndroid(out, "Carte")

        Dim nav = JObject.Parse(File.ReadAllText(Path.Combine(out, "Carte.nav")))
        Assert.Equal("Carte.geo", nav("geodatabase").ToString())
        Assert.Equal({100.0, 200.0, 200.0, 300.0}, nav("extent").Select(Function(v) CDbl(v)))
        Assert.Equal({"Parcelles", "Chemins", "Bornes"}.OrderBy(Function(n) n), nav("nonEditableLayers").Select(Function(v) v.ToString()).OrderBy(Function(n) n))
        Using connection As New SQLiteConnection($"Data Source={Path.Combine(out, "Carte.geo")}")
            connection.Open()
            Using command As New SQLiteCommand("SELECT ItemInfo FROM GDB_ServiceItems", connection)
                Assert.Contains("""capabilities"":""Create,Delete,Query,Update,Editing,Sync""", CStr(command.ExecuteScalar()))
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function GsflogMap_WritesTheBasemapWithItsMetadata() As Task
        Dim out = NewFolder()
        OpenProjectBehindTheCheck(out)
        ' The portal's account of the command line's user, on this machine's portal and file server.
        Servers.Portal().Users.Add(New PortailVALVOBEX.PortalUser With {.Email = "utilisateur", .Password = "motdepasse", .ClientID = "7"})

        Await Run.CreationCarteVALVOBEXLog(out, "Carte", "utilisateur", "motdepasse")

        Dim metadata As New Dictionary(Of String, String)
        Using connection As New SQLiteConnection($"Data Source={Path.Combine(out, "Carte.basemap")}")
            connection.Open()
            Using command As New SQLiteCommand("SELECT name, value FROM metadata", connection), reader = command.ExecuteReader()
                While reader.Read()
                    metadata(reader.GetString(0)) = reader.GetString(1)
                End While
            End Using
        End Using
        ' The task is handed the file name ("Carte.basemap") as the basemap's name.
        Assert.StartsWith("Carte", metadata("name"))
        Assert.True({"bounds", "center", "date"}.All(AddressOf metadata.ContainsKey))
        ' Sent to the client's folder of the file server, and handed to the portal.
        Assert.True(File.Exists(Path.Combine(Servers.FilesRoot, "foretsnord", "basemaps", "Carte.basemap")))
        Assert.Equal("Pending", Servers.Client().Basemaps.Single(Function(b) b.name = "Carte").status)
    End Function

    <Fact>
    Public Async Function WindowsMap_WkidWithoutTemplate_OpensThePicker_NoChoiceCancels() As Task
        Dim out = NewFolder()
        SetRunField("_map", New Map("Carte", SpatialReferenceBuilder.CreateSpatialReference(4326)))
        SetRunField("_layers", New List(Of Layer))

        ' The picker of a WKID that has a template closes with no choice (no one clicks OK).
        Await Assert.ThrowsAsync(Of OperationCanceledException)(Function() Run.CreationCarteVALVOBEXNavWindows(out, "Carte"))
        Assert.Empty(Directory.GetFileSystemEntries(out))
    End Function

    <Fact>
    Public Async Function ExistingOutputs_AreRefusedBeforeAnyExport() As Task
        Dim out = NewFolder()
        OpenProjectBehindTheCheck(out)
        Directory.CreateDirectory(Path.Combine(out, "Dossier"))
        File.WriteAllText(Path.Combine(out, "Geo.geo"), "")
        File.WriteAllText(Path.Combine(out, "Fond.basemap"), "")
        Dim before = Directory.GetFileSystemEntries(out).Length

        ' The Windows map's folder, the Android map's .geo beside its .nav, and the basemap.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() Run.CreationCarteVALVOBEXNavWindows(out, "Dossier"))
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() Run.CreationCarteVALVOBEXNavAndroid(out, "Geo"))
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() Run.CreationCarteVALVOBEXLog(out, "Fond", "utilisateur", "motdepasse"))
        ' The output folder must exist for the Windows map.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() Run.CreationCarteVALVOBEXNavWindows(Path.Combine(out, "absent"), "Carte"))
        Assert.Equal(before, Directory.GetFileSystemEntries(out).Length)
    End Function

    ''' <summary>
    ''' A project the host holds (one map of three layers, extent 100,200 to 200,300), opened as
    ''' Run.Execute opens it after a passing check: its first map and that map's feature layers are
    ''' loaded into Run's fields, and the code-page encodings are registered.
    ''' </summary>
    Private Shared Sub OpenProjectBehindTheCheck(folder As String)
        Dim map As New Map("Carte", Projected)
        Dim field As New Field("NOM", FieldType.String, 50)
        AddLayer(map, "Parcelles", GeometryType.Polygon, field, PolygonBuilderEx.CreatePolygon(Points(100, 200, 100, 300, 200, 300, 200, 200), Projected))
        AddLayer(map, "Chemins", GeometryType.Polyline, field, PolylineBuilderEx.CreatePolyline(Points(110, 210, 190, 290), Projected))
        AddLayer(map, "Bornes", GeometryType.Point, field, MapPointBuilderEx.CreateMapPoint(150, 250, Projected))
        Dim projectPath = Path.Combine(folder, "projet.aprx")
        Project.Create(projectPath, map)

        Dim opened = Project.OpenAsync(projectPath).Result
        Dim firstMap = opened.GetItems(Of MapProjectItem).First().GetMap()
        SetRunField("_map", firstMap)
        SetRunField("_layers", MapLayerManager.GetMapFeatureLayersAsync(esriGeometryType.esriGeometryAny, firstMap).Result)
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Private Shared Sub AddLayer(map As Map, name As String, type As GeometryType, field As Field, shape As ArcGIS.Core.Geometry.Geometry)
        Dim featureClass As New FeatureClass(name, type, Projected, {field})
        featureClass.CreateFeature(shape, New Dictionary(Of String, Object) From {{"NOM", name}})
        LayerFactory.Instance.CreateFeatureLayer(featureClass, map, map.Layers.Count)
    End Sub

    Private Shared Function Points(ParamArray xy As Double()) As List(Of MapPoint)
        Return Enumerable.Range(0, xy.Length \ 2).Select(Function(i) MapPointBuilderEx.CreateMapPoint(xy(2 * i), xy(2 * i + 1), Projected)).ToList()
    End Function

    Private Shared Sub SetRunField(name As String, value As Object)
        GetType(Run).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "PrileRexTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs PrileRex.exe (under Mono where the tests run under Mono) and returns its exit code and output lines.</summary>
    Private Shared Function RunProgram(ParamArray args As String()) As (ExitCode As Integer, Lines As String())
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrileRex.exe")
        Dim arguments = String.Join(" ", args.Select(Function(a) """" & a & """"))
        Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim start As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, """" & exe & """ ", "") & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Using process = Diagnostics.Process.Start(start)
            Dim output = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return (process.ExitCode, output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(ChrW(13))).ToArray())
        End Using
    End Function

End Class
