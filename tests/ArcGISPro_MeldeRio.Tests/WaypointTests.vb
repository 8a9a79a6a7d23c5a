Imports System.Data.SQLite
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.Waypoint
Imports Xunit

''' <summary>Machines' waypoints imported from their files into a point layer.</summary>
Public Class WaypointTests

    ''' <summary>
    ''' Opening a connection to a path that does not exist creates the SQLite file, so each .geogsf
    ''' is built from SQL; several ";"-separated statements run in the one ExecuteNonQuery.
    ''' </summary>
    Private Shared Sub Execute(database As String, sql As String)
        Using connection As New SQLiteConnection("Data Source=" & database)
            connection.Open()
            Using command As New SQLiteCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A machine's file of the Android program: one waypoint, without a time.</summary>
    Private Shared Function AndroidFile(folder As String) As String
        Dim android = IO.Path.Combine(folder, "abatteuse.geogsf")
        ' The Android layout: one "features" table whose geometry is JSON, with machine_name
        ' "Abatteuse 7" and no time column.
        Execute(android, "CREATE TABLE features (layer TEXT, valvobex_prj_wkid INTEGER, valvobex_geometry_type TEXT, valvobex_geometry_json TEXT, Ident TEXT, machine_name TEXT, machine_id TEXT);" &
                         "INSERT INTO features VALUES ('waypoint', 0, 'POINT', '{""x"":-71.2,""y"":46.8,""spatialReference"":{""wkid"":4326}}', 'Pile 1', 'Abatteuse 7', 'A7')")
        Return android
    End Function

    ''' <summary>Chooses the layer in the window's output list.</summary>
    Private Shared Sub ChooseOutput(wnd As WndImportWaypoint, layer As FeatureLayer)
        ' The output control's combo box is private, so it is read by reflection from its
        ' "_outputs" field.
        Dim outputs = CType(GetType(Geoprocess.UscGeoprocessingOutput).GetField("_outputs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Element(Of Geoprocess.UscGeoprocessingOutput)(wnd, "uscGeoprocessingOutput")), ComboBox)
        ' Single fails if the layer is listed zero times or more than once.
        outputs.SelectedItem = outputs.Items.OfType(Of ProcessingOutputExistingLayer).Single(Function(o) o.FeatureLayer Is layer)
    End Sub

    <Fact>
    Public Async Function ImportWaypoints_OfTheAndroidAndWindowsFiles_IntoThePointLayer() As Task
        Dim map = NewMap()
        ' An empty WGS 84 point layer with no fields; the FICH_NOM, Ident, Machine and X_coord
        ' values read back later are written by the import.
        Dim waypoints = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("waypoints", GeometryType.Point, SpatialReferences.WGS84, New List(Of Field)), map)
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "waypoints_" & Guid.NewGuid().ToString("N"))).FullName
        ' A machine's file of the Android program (its spatial reference is set to WGS 84 on import).
        Dim android = AndroidFile(folder)
        ' A file of the Windows program: its Waypoint table.
        Dim windows = IO.Path.Combine(folder, "debardeur.geogsf")
        ' The Windows layout: a "Waypoint" table with plain X/Y columns and Time_ written as "yyyy
        ' MM dd HH:mm:ss".
        Execute(windows, "CREATE TABLE Waypoint (Ident TEXT, CMT TEXT, X_coord REAL, Y_coord REAL, Time_ TEXT, valvobex_prj_wkid INTEGER);" &
                         "INSERT INTO Waypoint VALUES ('Pile 2', 'sapin', -71.3, 46.9, '2024 05 02 10:00:00', 4326)")

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndImportWaypoint)("ArcGISPro_MeldeRio_DALNORELGallery", 1)
                       Element(Of RadioButton)(wnd, "radLocalFiles").IsChecked = True
                       wnd.FilesToImport.Add(New CheckedItem(Of String)(android, True))
                       wnd.FilesToImport.Add(New CheckedItem(Of String)(windows, True))
                       ' The layer chosen in the output list.
                       ChooseOutput(wnd, waypoints)
                       ' The OK handler named in the window's markup is raised directly and
                       ' awaited, so the import has finished before the asserts.
                       Await RaiseMarkupHandler(wnd, "BtnOK_OnClick", Element(Of Button)(wnd, "btnOK"))
                   End Function)

        ' Rows come in file order, Android first, each carrying its source file name.
        Assert.Equal(New Object() {"abatteuse.geogsf", "debardeur.geogsf"}, Values(waypoints, "FICH_NOM"))
        Assert.Equal(New Object() {"Pile 1", "Pile 2"}, Values(waypoints, "Ident"))
        ' The Windows table has no machine column, so its row's Machine is Nothing.
        Assert.Equal(New Object() {"Abatteuse 7", Nothing}, Values(waypoints, "Machine"))
        ' -71.2 comes from the Android geometry JSON, -71.3 from the Windows X_coord column.
        Assert.Equal(New Object() {-71.2, -71.3}, Values(waypoints, "X_coord"))
        ' The temporary layers of the import are not left in the map.
        Assert.Single(map.GetLayersAsFlattenedList())

        ' A file with neither table is refused by the import of Windows files.
        Dim empty = IO.Path.Combine(folder, "vide.geogsf")
        ' The table is named neither "features" nor "Waypoint".
        Execute(empty, "CREATE TABLE autre (x REAL)")
        Dim refused As New GSFNAV.Windows.ImportGSFNAVWindowsGeogsfTask(empty, "waypoint", folder, Nothing)
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() refused.Execute())
    End Function

    <Fact>
    Public Async Function ImportWaypoints_FromTheCloud_AFileThatFailsToDownloadIsShownAsAnError() As Task
        Servers.Portal()
        Dim machine = IO.Path.Combine(Servers.FilesRoot, "foretsnord", "machines", "15_Abatteuse 8")
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(machine, "Waypoints")).FullName
        Dim absent = IO.Path.Combine(folder, "absent.geogsf")
        ' A copy of the Android file gives machine 15 two files: abatteuse.geogsf and
        ' absent.geogsf.
        File.Copy(AndroidFile(folder), absent)
        Dim map = NewMap()
        Dim waypoints = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("waypoints", GeometryType.Point, SpatialReferences.WGS84, New List(Of Field)), map)
        Dim pwd = Await PortailVALVOBEX.PortailVALVOBEXManager.GetPWD(Await PortailVALVOBEX.PortailVALVOBEXManager.GetAccessToken())
        ' Only machine 15's entries are kept, so files other tests put on the server do not enter
        ' the import.
        Dim entries = (Await PortailVALVOBEX.FTPManager.GetFilesOnFTP(pwd)).Where(Function(e) e.MachineID = 15).ToList()
        Dim shown As Window = Nothing
        Try
            Await OnUi(Async Function()
                           ' The error window is captured when shown so its tree can be read after
                           ' the import.
                           Windows.OnShown = Sub(w) If TypeOf w Is DALNOREL.GPS.WndImportErrors Then shown = w
                           Dim wnd = Await ClickGalleryItem(Of WndImportWaypoint)("ArcGISPro_MeldeRio_DALNORELGallery", 1)
                           Element(Of RadioButton)(wnd, "radCloud").IsChecked = True
                           ' The machine's two files in the cloud's list (the test-run WPF has no collection view to list them), ticked.
                           GetType(WndImportWaypoint).GetField("_cloudEntries", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(wnd, entries)
                           entries.ForEach(Sub(e) e.IsChecked = True)
                           ' One leaves the server before the download.
                           File.Delete(absent)
                           ChooseOutput(wnd, waypoints)
                           Await RaiseMarkupHandler(wnd, "BtnOK_OnClick", Element(Of Button)(wnd, "btnOK"))
                       End Function)
        Finally
            Windows.OnShown = Nothing
            ' The machine folder is removed so later listings of the shared file server do not see
            ' it.
            Directory.Delete(machine, True)
        End Try

        ' Only the file still on the server is imported, giving its one waypoint.
        Assert.Equal(New Object() {"Pile 1"}, Values(waypoints, "Ident"))
        Assert.NotNull(shown)
        Dim listed = Element(Of TreeView)(shown, "treeViewErrors").Items.Cast(Of TreeViewItem)().Select(Function(i) CStr(i.Header))
        ' The error tree holds exactly one item, whose header ends with the missing file's remote
        ' path.
        Assert.EndsWith("/absent.geogsf", Assert.Single(listed))
    End Function

    <Fact>
    Public Async Function ImportWaypoints_FilteredByDate_OnlyTheWaypointsTimedInTheRange() As Task
        Dim map = NewMap()
        Dim waypoints = LayerFactory.Instance.CreateFeatureLayer(New FeatureClass("waypoints", GeometryType.Point, SpatialReferences.WGS84, New List(Of Field)), map)
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "waypoints_" & Guid.NewGuid().ToString("N"))).FullName
        ' The Android file's waypoints have no time.
        Dim android = AndroidFile(folder)
        Dim windows = IO.Path.Combine(folder, "debardeur.geogsf")
        ' Two timed waypoints: Pile 2 on 2 May and Pile 3 on 2 June.
        Execute(windows, "CREATE TABLE Waypoint (Ident TEXT, CMT TEXT, X_coord REAL, Y_coord REAL, Time_ TEXT, valvobex_prj_wkid INTEGER);" &
                         "INSERT INTO Waypoint VALUES ('Pile 2', 'sapin', -71.3, 46.9, '2024 05 02 10:00:00', 4326);" &
                         "INSERT INTO Waypoint VALUES ('Pile 3', 'sapin', -71.4, 46.9, '2024 06 02 10:00:00', 4326)")

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndImportWaypoint)("ArcGISPro_MeldeRio_DALNORELGallery", 1)
                       Element(Of RadioButton)(wnd, "radLocalFiles").IsChecked = True
                       wnd.FilesToImport.Add(New CheckedItem(Of String)(android, True))
                       wnd.FilesToImport.Add(New CheckedItem(Of String)(windows, True))
                       Element(Of CheckBox)(wnd, "chkFilterByDate").IsChecked = True
                       ' The range runs from 1 to 31 May.
                       wnd.LowerDate = New DateTime(2024, 5, 1)
                       wnd.UpperDate = New DateTime(2024, 5, 31)
                       ChooseOutput(wnd, waypoints)
                       Await RaiseMarkupHandler(wnd, "BtnOK_OnClick", Element(Of Button)(wnd, "btnOK"))
                   End Function)

        ' Pile 2 (2 May) falls inside the range, Pile 3 (2 June) falls outside it, and the Android
        ' waypoint has no time, so only Pile 2 is imported.
        Assert.Equal(New Object() {"Pile 2"}, Values(waypoints, "Ident"))
    End Function

End Class
