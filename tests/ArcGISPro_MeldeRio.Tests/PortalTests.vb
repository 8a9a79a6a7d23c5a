Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGISPro_MeldeRio.FTP
Imports ArcGISPro_MeldeRio.GSFLOG
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports PortailVALVOBEX
Imports Xunit

''' <summary>
''' The portal's jobs against its local replacement and the file server on this machine: portal
''' configuration, basemap export and management, image tiles, the machines' files of the cloud.
''' </summary>
Public Class PortalTests

    ''' <summary>
    ''' Each call makes a new folder under the temp path, named with a GUID in "N" format (32 hex
    ''' digits, no dashes), so tests never write into each other's folders; the folder is left in
    ''' place afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "portail_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Async Function Configuration_ChosenCategory_FilesTheBasemapSentToThePortal_ANameTakenIsRefused() As Task
        ' Servers.Client() starts the local portal and its sftp server on first use and returns
        ' client "7", whose files sit under FilesRoot/foretsnord; the categories and sectors are
        ' reset so the window lists only what is set here.
        Dim client = Servers.Client()
        client.CategoriesActive = True
        client.Categories.Clear()
        client.Categories.AddRange({New Named With {.id = 1, .name = "Résineux"}, New Named With {.id = 2, .name = "Feuillus"}})
        client.Sectors.Clear()
        client.Sectors.Add(New Named With {.id = 3, .name = "Nord"})
        NewMap()
        Dim basemap = Path.Combine(NewFolder(), "Secteur est.basemap")
        ' 200,000 bytes cycling through 0..250, so the upload is compared on varied content and
        ' its size can be checked exactly as 200000L.
        File.WriteAllBytes(basemap, Enumerable.Range(0, 200000).Select(Function(i) CByte(i Mod 251)).ToArray())

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndPortailVALVOBEXConfiguration)("ArcGISPro_MeldeRio_ConfigGallery", 1)
                       Dim categories = Element(Of ComboBox)(wnd, "cboCategory")
                       ' The list starts with an empty-named entry before the two categories, so
                       ' index 2 picks "Feuillus" (id 2), the categoryID checked after the export.
                       Assert.Equal({"", "Résineux", "Feuillus"}, categories.Items.Cast(Of PortailVALVOBEXManager.Category).Select(Function(c) c.Name))
                       categories.SelectedIndex = 2
                       Await Click(Element(Of Button)(wnd, "BtnOK"))
                   End Function)
        ' The export window is a button of the ribbon.
        Await OnUi(Async Function()
                       AddInTests.LoadedModule()
                       Await Settle(Sub() ArcGIS.Desktop.Framework.FrameworkApplication.Click(CType(ArcGIS.Desktop.Framework.FrameworkApplication.CreatePlugIn("ArcGISPro_MeldeRio_ShowWndExportBasemapToPortail"), ArcGIS.Desktop.Framework.Contracts.Button)))
                       ' The ribbon button's click must leave exactly one export window open;
                       ' Single fails on none or two.
                       Dim export = System.Windows.Application.Current.Windows.OfType(Of WndExportBasemapToPortail).Single()
                       Element(Of TextBox)(export, "txtFile").Text = basemap
                       Await export.RunAsync()
                       ' The same name again.
                       Await Assert.ThrowsAsync(Of ApplicationException)(Function() export.RunAsync())
                   End Function)

        ' The upload keeps its file name, ".basemap" included, under the client's "basemaps"
        ' folder on the file server and must match the local file byte for byte.
        Assert.Equal(File.ReadAllBytes(basemap), File.ReadAllBytes(Path.Combine(Servers.FilesRoot, "foretsnord", "basemaps", "Secteur est.basemap")))
        Dim processed = client.Basemaps.Single(Function(b) b.name = "Secteur est")
        ' The portal's record is named without the extension and must be Pending, filed under
        ' category 2, with no sector although sector 3 exists, and sized at the 200000 bytes
        ' written.
        Assert.Equal(("Pending", 2, CType(Nothing, Integer?), 200000L), (processed.status, processed.categoryID.Value, processed.sectorID, processed.size.Value))
    End Function

    <Fact>
    Public Async Function ManageBasemaps_ListsTheAccountsBasemaps_DeletesTheChosenOnesOnceAgreed() As Task
        Dim client = Servers.Client()
        client.Basemaps.Clear()
        ' Added as "Lac" then "Baie", so the name order asserted next is the window's sort and not
        ' the insertion order.
        client.Basemaps.AddRange({New PortalBasemap With {.name = "Lac", .status = "Ready"}, New PortalBasemap With {.name = "Baie", .status = "Error", .errorDetails = "illisible"}})
        NewMap()
        Dim listed As List(Of String) = Nothing
        Dim asked = 0
        ' The prompt counter answers No to the first confirmation and Yes to every later one, so
        ' the first DeleteAsync is refused and the second goes through.
        MessageBox.Answer = Function(text, buttons)
                                asked += 1
                                Return If(asked = 1, System.Windows.MessageBoxResult.No, System.Windows.MessageBoxResult.Yes)
                            End Function
        Try
            Await OnUi(Async Function()
                           Dim wnd = Await ClickGalleryItem(Of WndManagePortailVALVOBEXBasemaps)("ArcGISPro_MeldeRio_VALVOBEXLogGallery", 2)
                           Assert.Equal({"Baie", "Lac"}, wnd.Basemaps.Select(Function(b) b.name))
                           Dim baie = wnd.Basemaps.Where(Function(b) b.name = "Baie").ToList()
                           ' Refused first, then agreed.
                           Await wnd.DeleteAsync(baie)
                           ' After the refusal both basemaps are still listed.
                           Assert.Equal(2, wnd.Basemaps.Count)
                           Await wnd.DeleteAsync(baie)
                           listed = wnd.Basemaps.Select(Function(b) b.name).ToList()
                       End Function)
        Finally
            ' Reset in Finally so a failure here does not leave scripted answers for other tests.
            MessageBox.Answer = Nothing
        End Try

        Assert.Equal({"Lac"}, listed)
        ' The deletion must reach the portal's own store as well as the window's list.
        Assert.Equal({"Lac"}, client.Basemaps.Select(Function(b) b.name))
    End Function

    <Fact>
    Public Async Function Tiles_GeoreferencedImagesBuiltIntoTheTilesFile_SentAndProcessed() As Task
        Dim client = Servers.Client()
        NewMap()
        Dim images = NewFolder()
        Dim grid = Path.Combine(images, "ortho.asc")
        ' A 4 by 4 ASCII grid with 2500-unit cells, covering x -7900000 to -7890000 and y 5690000
        ' to 5700000; every row holds 10 80 160 240.
        File.WriteAllText(grid, "ncols 4" & vbLf & "nrows 4" & vbLf & "xllcorner -7900000" & vbLf & "yllcorner 5690000" & vbLf & "cellsize 2500" & vbLf & String.Concat(Enumerable.Repeat("10 80 160 240" & vbLf, 4)))
        Dim ortho = Path.Combine(images, "ortho.tif")
        ' gdal_translate, found on the PATH, gives the grid the EPSG:3857 reference and Byte
        ' cells, turning it into the georeferenced GeoTIFF the tiles window takes.
        Using gdal = Process.Start(New ProcessStartInfo("gdal_translate", $"-q -a_srs EPSG:3857 -ot Byte ""{grid}"" ""{ortho}""") With {.UseShellExecute = False})
            gdal.WaitForExit()
        End Using
        Dim output = NewFolder()
        Dim tiles As String = Nothing

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndExportGSFLOGTiles)("ArcGISPro_MeldeRio_VALVOBEXLogGallery", 1)
                       ' Item 1 of this gallery opens the tiles window, set for the GsflogMap file
                       ' type.
                       Assert.Equal(FTPManager.FileType.GsflogMap, wnd.FileType)
                       ' No image yet.
                       Await Assert.ThrowsAsync(Of ApplicationException)(Function() wnd.RunAsync())
                       wnd.Files.Add(ortho)
                       Element(Of TextBox)(wnd, "txtName").Text = "Ortho nord"
                       Element(Of TextBox)(wnd, "txtOutput").Text = output
                       ' With an image, a name and an output folder set, RunAsync returns the path
                       ' of the tiles file it built.
                       tiles = Await wnd.RunAsync()
                   End Function)

        ' The output is named from the text box plus ".tiles" in the chosen folder.
        Assert.Equal(Path.Combine(output, "Ortho nord.tiles"), tiles)
        ' The same bytes must reach the client's "basemaps" folder on the file server, and the
        ' portal must record it as Pending.
        Assert.Equal(File.ReadAllBytes(tiles), File.ReadAllBytes(Path.Combine(Servers.FilesRoot, "foretsnord", "basemaps", "Ortho nord.tiles")))
        Assert.Equal("Pending", client.Basemaps.Single(Function(b) b.name = "Ortho nord").status)
    End Function

    <Fact>
    Public Async Function Tiles_ManyImagesWithoutGeoreference_TheUserIsAsked_NoStops() As Task
        ' Enough images that their paths, which the wrapper lists on its error output, fill the pipe.
        Dim folder = Directory.CreateDirectory(Path.Combine(NewFolder(), New String("i"c, 180))).FullName
        ' 350 paths, each holding the 180-character folder name, which is enough volume on the
        ' error output to fill the pipe.
        Dim images = Enumerable.Range(0, 350).Select(Function(i) Path.Combine(folder, $"image_{i:0000}.asc")).ToList()
        For Each image In images
            ' Each image is a 2 by 2 grid with no spatial reference, so none is georeferenced.
            File.WriteAllText(image, "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "1 2" & vbLf & "3 4" & vbLf)
        Next
        ' Every question is answered No, which has to end the validation with an
        ' ApplicationException.
        MessageBox.Answer = Function(text, buttons) System.Windows.MessageBoxResult.No
        Try
            ' The paths go in as one "|"-joined string; Task.Run keeps the call off the test's
            ' thread so a hang can be timed.
            Dim validation = Task.Run(Function() ArcGISPro_MeldeRio.Gdal.GdalManager.ValidateFilesGdalWrapper(String.Join("|", images)))

            ' WhenAny returns the validation task only if it ends within a minute; otherwise the
            ' delay wins, Assert.Same fails, and the test reports a hang instead of blocking.
            Assert.Same(validation, Await Task.WhenAny(validation, Task.Delay(TimeSpan.FromMinutes(1))))
            Await Assert.ThrowsAsync(Of ApplicationException)(Function() validation)
        Finally
            MessageBox.Answer = Nothing
        End Try
    End Function

    <Fact>
    Public Async Function CloudFiles_TheMachinesFilesListedByMachineAndGroup_Downloaded() As Task
        Servers.Portal()
        ' The machine folder name "12_Abatteuse 3" is expected to yield MachineID 12 and
        ' MachineName "Abatteuse 3", and its "Waypoints" subfolder the Group.
        Dim folder = Directory.CreateDirectory(Path.Combine(Servers.FilesRoot, "foretsnord", "machines", "12_Abatteuse 3", "Waypoints")).FullName
        ' "points" is 6 bytes, hence the FileSize of 6L checked below.
        File.WriteAllText(Path.Combine(folder, "2024_06_01.geogsf"), "points")
        Dim pwd = Await PortailVALVOBEXManager.GetPWD(Await PortailVALVOBEXManager.GetAccessToken())

        Dim entries = Await FTPManager.GetFilesOnFTP(pwd)

        ' Single holds only while no other test leaves a machine file in the shared FilesRoot.
        Dim entry = entries.Single()
        Assert.Equal((12, "Abatteuse 3", "Waypoints", "2024_06_01.geogsf", 6L), (entry.MachineID, entry.MachineName, entry.Group, entry.FileName, entry.FileSize))
        Dim output = NewFolder()
        ' A made-up entry, the real FullName plus ".absent", is downloaded with the real one to
        ' show one missing file does not stop the rest.
        Dim download As New FTPDownloadTask(pwd, entries.Concat({New FtpEntry With {.FullName = entry.FullName & ".absent", .FileName = "absent.geogsf"}}).ToList(), output, Nothing)
        Await download.Execute()
        ' On failure, the message joins the download errors so the cause is shown.
        Assert.True(download.OutputPaths.ContainsKey(entry.FullName), String.Join(" / ", download.DownloadErrors.Values.Select(Function(e) e.ToString())))
        Assert.Equal("points", File.ReadAllText(download.OutputPaths(entry.FullName)))
        ' A file the server lacks is noted, the others fetched.
        Assert.Equal({entry.FullName & ".absent"}, download.DownloadErrors.Keys)

        ' Wrong credentials: the portal refuses the login.
        Servers.SignIn("technicien@foretsnord.example", "autre")
        ' The settings are shared through Servers, so Finally restores the right password for the
        ' tests that follow.
        Try
            Await Assert.ThrowsAsync(Of ApplicationException)(Function() PortailVALVOBEXManager.GetAccessToken())
        Finally
            Servers.SignIn("technicien@foretsnord.example", "motdepasse")
        End Try
    End Function

End Class
