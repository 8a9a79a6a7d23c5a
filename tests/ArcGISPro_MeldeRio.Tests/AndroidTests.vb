Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.Data.Raster
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports Xunit

''' <summary>The handheld (Android) map gallery's jobs.</summary>
Public Class AndroidTests

    ''' <summary>A raster of 4 by 3 cells of 10 m, as a grid file, on the active map.</summary>
    Private Shared Function AddRaster(map As Map, folder As String) As RasterLayer
        ' The ASCII grid header and its 12 values describe 4 columns by 3 rows of 10 m cells from
        ' 0,0, that is 40 by 30 m.
        Dim path = IO.Path.Combine(folder, "ortho.asc")
        File.WriteAllText(path, "ncols 4" & vbLf & "nrows 3" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf &
                                "1 2 3 4" & vbLf & "5 6 7 8" & vbLf & "9 10 11 12" & vbLf)
        ' The in-memory Raster has the same size and extent as the file, and the layer points at
        ' the file by Uri; the failure check later deletes that file through GetPath.
        Dim layer As New RasterLayer("ortho", New Raster(4, 3, 1, RasterPixelType.U8, EnvelopeBuilderEx.CreateEnvelope(0, 0, 40, 30, Projected)), New Uri(path))
        map.AddLayer(layer)
        Return layer
    End Function

    Private Shared Function NewFolder(name As String) As String
        ' The GUID suffix makes each folder new on every run, so files left by an earlier run
        ' cannot satisfy the counts.
        Return Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), name & "_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Async Function SplitRaster_CutsTheRasterIntoTilesOfTheGivenSize() As Task
        Dim map = NewMap()
        Dim raster = AddRaster(map, NewFolder("raster"))
        Dim output = NewFolder("tuiles")

        Await OnUi(Async Function()
                       ' Item 2 of the Android gallery opens the raster-splitting window.
                       Dim wnd = Await ClickGalleryItem(Of WndSplitRaster)("ArcGISPro_MeldeRio_GSFNAVAndroidGallery", 2)
                       Dim layers = Element(Of ComboBox)(wnd, "cboLayers")
                       ' ItemsSource is filled before SelectedItem is set, so the raster layer can
                       ' be found among the items.
                       layers.ItemsSource = wnd.ListOfLayers
                       layers.SelectedItem = raster
                       Element(Of TextBox)(wnd, "txtHeight").Text = "2"
                       Element(Of TextBox)(wnd, "txtWidth").Text = "2"
                       Element(Of RadioButton)(wnd, "radGlobal").IsChecked = True
                       Element(Of RadioButton)(wnd, "radProjData").IsChecked = True
                       Element(Of TextBox)(wnd, "txtOutput").Text = output
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                   End Function)

        ' 4 by 3 cells in tiles of 2 by 2: two columns, two rows (the last one cell high).
        Dim tiles = Directory.GetFiles(output, "*.TIF").OrderBy(Function(t) t).ToList()
        ' Only .TIF files are counted, and sorting by name makes the list stable from run to run.
        Assert.Equal(4, tiles.Count)

        ' A raster whose file is gone fails the tool, and the task.
        File.Delete(raster.GetPath().LocalPath)
        ' The task is built directly with the same 2 by 2 tile size, without the window, so the
        ' ApplicationException must come from the task itself.
        Dim gone As New SplitRasterTask(raster, output, 2, 2, Nothing, Projected, Nothing)
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() gone.Execute())
    End Function

    <Fact>
    Public Async Function ExportAndroidMap_TheProjectFileAndItsEditableGeodatabase() As Task
        Dim map = NewMap()
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New ArcGIS.Core.Data.Field("NOM", ArcGIS.Core.Data.FieldType.String, 20)}, Square(0, 0, 100))
        ' An accented value checks that the text reaches the SQLite geodatabase unchanged.
        SetValues(stands, "NOM", "Érablière")
        Dim output = NewFolder("android")
        ' The geodatabase is expected beside the .nav file, under the same base name with .geo.
        Dim nav = IO.Path.Combine(output, "carte.nav")

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExportAndroid)("ArcGISPro_MeldeRio_GSFNAVAndroidGallery", 0)
                       ' The map's one layer is already checked for export when the window opens.
                       Assert.True(wnd.ListOfLayers.Single().IsExported)
                       Element(Of RadioButton)(wnd, "radFichiers").IsChecked = True
                       Element(Of TextBox)(wnd, "TxtOutputPath").Text = nav
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                   End Function)

        Dim project = ArcGISPro_MeldeRio.GSFNAV.Android.Android.ReadProjectFile(nav)
        Assert.Equal("carte.geo", project.geodatabase)
        ' The project's extent is expected to equal the bounds of the single square.
        Assert.Equal({0.0, 0.0, 100.0, 100.0}, project.extent)
        Using connection As New System.Data.SQLite.SQLiteConnection("Data Source=" & IO.Path.Combine(output, "carte.geo"))
            connection.Open()
            Using command As New System.Data.SQLite.SQLiteCommand("SELECT NOM FROM peuplements", connection)
                Assert.Equal("Érablière", command.ExecuteScalar())
            End Using
            ' The handheld may edit the layers.
            Using command As New System.Data.SQLite.SQLiteCommand("SELECT ItemInfo FROM GDB_ServiceItems", connection)
                ' The ItemInfo JSON of the service item must grant the editing and sync
                ' capabilities.
                Assert.Contains("""capabilities"":""Create,Delete,Query,Update,Editing,Sync""", CStr(command.ExecuteScalar()))
            End Using
        End Using

        ' To the handheld itself (a simulated device), into its maps folder.
        Dim devices = NewFolder("appareils")
        Dim storage = Directory.CreateDirectory(IO.Path.Combine(devices, "Tablette", "Stockage interne")).FullName
        ' The variable is set before the window opens, so its device list is read from this folder
        ' tree, with Tablette/Stockage interne as the device's storage.
        Environment.SetEnvironmentVariable("PORTABLE_DEVICES_ROOT", devices)
        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExportAndroid)("ArcGISPro_MeldeRio_GSFNAVAndroidGallery", 0)
                       Element(Of ComboBox)(wnd, "cboMtpDrives").ItemsSource = wnd.ListOfMtpDrives
                       ' Choosing radMTP is given time to settle so the window can pick a drive,
                       ' and the next line checks that one was picked.
                       Await Settle(Sub() Element(Of RadioButton)(wnd, "radMTP").IsChecked = True)
                       Assert.NotNull(Element(Of ComboBox)(wnd, "cboMtpDrives").SelectedItem)
                       ' Only a base name is given here: on the device, both files go into its
                       ' ValvobexMaps folder under that name.
                       Element(Of TextBox)(wnd, "TxtOutputName").Text = "terrain"
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                   End Function)
        ' Exactly two files must be present, sorted by name so they compare in order with the
        ' expected array.
        Assert.Equal({"terrain.geo", "terrain.nav"}, Directory.GetFiles(IO.Path.Combine(storage, "ValvobexMaps")).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f))
    End Function

    <Fact>
    Public Async Function ExportAndroidMap_NoLayerChecked_IsRefused_TheProjectKeepsItsUnsavedChanges() As Task
        Dim map = NewMap()
        AddLayer(map, "peuplements", GeometryType.Polygon, {New ArcGIS.Core.Data.Field("NOM", ArcGIS.Core.Data.FieldType.String, 20)}, Square(0, 0, 100))
        Dim project = ArcGIS.Desktop.Core.Project.Current
        ' The project is marked as having unsaved changes, so the test can see that the refusal
        ' leaves them in place.
        project.SetDirty(True)

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExportAndroid)("ArcGISPro_MeldeRio_GSFNAVAndroidGallery", 0)
                       ' Unchecking the only layer leaves nothing to export, which is what makes
                       ' the window refuse.
                       wnd.ListOfLayers.Single().IsExported = False
                       Element(Of RadioButton)(wnd, "radFichiers").IsChecked = True
                       Element(Of TextBox)(wnd, "TxtOutputPath").Text = IO.Path.Combine(NewFolder("android"), "carte.nav")
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                   End Function)

        ' Refused before the project was copied: the open project is left as it was, changes unsaved.
        Assert.Same(project, ArcGIS.Desktop.Core.Project.Current)
        Assert.True(project.IsDirty)
        ' The project's path is also still in the list of recent projects.
        Assert.Contains(project.Path, ArcGIS.Desktop.Core.Project.GetRecentProjects())
    End Function

End Class
