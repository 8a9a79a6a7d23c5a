Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.VALVOBEXMobile
Imports Xunit

''' <summary>Handheld layer files imported into the map.</summary>
Public Class MobileImportTests

    ''' <summary>A handheld layer file: its features table with two points (NAD83 MTM 8) and their attributes.</summary>
    Friend Shared Function WriteGeogsf(path As String, layer As String) As String
        ' The file is a new SQLite database at the given path, whatever its extension.
        Using connection As New SQLiteConnection("Data Source=" & path)
            connection.Open()
            ' After the fixed columns (layer, wkid, geometry type and JSON, empty photo and audio
            ' lists) come the attribute columns NOM and HAUTEUR, which are expected to become
            ' fields of the imported layer.
            Using command As New SQLiteCommand("CREATE TABLE features (layer TEXT, valvobex_prj_wkid INTEGER, valvobex_geometry_type TEXT, valvobex_geometry_json TEXT, valvobex_photos TEXT, valvobex_audio TEXT, NOM TEXT, HAUTEUR REAL);" &
                                               "INSERT INTO features VALUES (@layer, 32188, 'POINT', '{""x"":100,""y"":200,""spatialReference"":{""wkid"":32188}}', '', '', 'sapin', 12.5);" &
                                               "INSERT INTO features VALUES (@layer, 32188, 'POINT', '{""x"":300,""y"":400,""spatialReference"":{""wkid"":32188}}', '', '', 'bouleau', 8);", connection)
                ' The layer column names the layer that is created on import ("releves",
                ' "placettes").
                command.Parameters.AddWithValue("@layer", layer)
                command.ExecuteNonQuery()
            End Using
        End Using
        ' The path is returned so a caller can build and write it in one expression.
        Return path
    End Function

    <Fact>
    Public Async Function ImportMobileLayers_FromAFile_IntoANewLayerOfTheGeodatabase() As Task
        Dim map = NewMap()
        ' A new GUID-named folder serves as both the source and the output folder.
        Dim folder = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "mobile_" & Guid.NewGuid().ToString("N"))).FullName
        Dim file = WriteGeogsf(IO.Path.Combine(folder, "releves.gsfmobile"), "releves")

        Await OnUi(Async Function()
                       ' Item 3 of the VALVOBEXLog gallery opens the handheld import window.
                       Dim wnd = Await ClickGalleryItem(Of WndImportVALVOBEXMobile)("ArcGISPro_MeldeRio_VALVOBEXLogGallery", 3)
                       ' The files-on-disk mode reads files from the path typed below.
                       Element(Of RadioButton)(wnd, "radFichiers").IsChecked = True
                       Element(Of TextBox)(wnd, "txtPath").Text = folder
                       ' What choosing the file in the window's file dialog does.
                       Await Settle(Sub() wnd.LayerEntries.Add(New MobileFileEntry(New FileHelper.DiskFile(file), MapLayerManager.GetMapFeatureLayers(ArcGIS.Core.CIM.esriGeometryType.esriGeometryAny))))
                       ' The file's two feature rows are counted when its entry is added, before
                       ' any import runs.
                       Assert.Equal(2L, wnd.LayerEntries.Single().FeatureCount)
                       ' OK starts the import; Click waits until its Async Sub handlers are done.
                       Await Click(Element(Of Button)(wnd, "btnOK"))
                   End Function)

        Dim imported = map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "releves")
        ' Attributes keep the table's row order: "sapin" then "bouleau", with 12.5 and 8.
        Assert.Equal(New Object() {"sapin", "bouleau"}, Values(imported, "NOM"))
        Assert.Equal(New Object() {12.5, 8.0}, Values(imported, "HAUTEUR"))
        ' The second point's coordinates come from its geometry JSON, x 300 and y 400.
        Assert.Equal((300.0, 400.0), (CType(Shapes(imported)(1), MapPoint).X, CType(Shapes(imported)(1), MapPoint).Y))

        ' From the handheld itself (a simulated device): the files of its export folder.
        Dim devices = Directory.CreateDirectory(IO.Path.Combine(folder, "appareils")).FullName
        ' The device is laid out as devices root / device / storage / export folder, and the
        ' import is expected to find its files there.
        Dim export = Directory.CreateDirectory(IO.Path.Combine(devices, "Tablette", "Stockage interne", "ValvobexExport")).FullName
        WriteGeogsf(IO.Path.Combine(export, "placettes.gsfmobile"), "placettes")
        ' The environment variable points the device lookup at this folder; nothing in the test
        ' clears it afterwards.
        Environment.SetEnvironmentVariable("PORTABLE_DEVICES_ROOT", devices)
        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of WndImportVALVOBEXMobile)("ArcGISPro_MeldeRio_VALVOBEXLogGallery", 3)
                       Element(Of TextBox)(wnd, "txtPath").Text = folder
                       ' Choosing the device mode starts the listing of the device's files, so the
                       ' choice is made inside Settle.
                       Await Settle(Sub() Element(Of RadioButton)(wnd, "radMTP").IsChecked = True)
                       ' Only the export folder's one file is listed.
                       Assert.Equal("placettes.gsfmobile", wnd.LayerEntries.Single().File.Name)
                       Await Click(Element(Of Button)(wnd, "btnOK"))
                   End Function)
        ' The device's file is imported like a disk file, under its own layer name.
        Assert.Equal(New Object() {"sapin", "bouleau"}, Values(map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "placettes"), "NOM"))

        ' A file that holds no handheld features table is refused.
        Dim other = IO.Path.Combine(folder, "autre.gsfmobile")
        Using connection As New SQLiteConnection("Data Source=" & other)
            connection.Open()
            ' The file holds a "points" table but no "features" table.
            Using command As New SQLiteCommand("CREATE TABLE points (x REAL)", connection)
                command.ExecuteNonQuery()
            End Using
        End Using
        ' The task is built directly from the file's parameters, with the output "autre" in the
        ' same folder.
        Dim refused As New ImportVALVOBEXMobileTask(New ImportAndroidTaskFileParameters(other), "autre", folder, Nothing)
        ' A file without the features table must raise an ApplicationException.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() refused.Execute())
    End Function

End Class
