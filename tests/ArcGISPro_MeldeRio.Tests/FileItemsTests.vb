Imports System.IO
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Mapping
Imports Newtonsoft.Json.Linq
Imports System.Windows.Controls
Imports Xunit

''' <summary>The add-in's jobs on files: the .sym file of a shapefile, the import of a handheld layer file, the project's IMG items and the files dropped.</summary>
Public Class FileItemsTests

    ''' <summary>
    ''' Each call makes a new folder with a unique name under the temp path. Tests therefore never
    ''' see each other's shapefiles, .sym files or copied photos.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "meldeRio_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Async Function SymFile_TheShapefileLayersRendererAsJson_OnlyTheSelectedValuesWhenAsked() As Task
        Dim map = NewMap()
        Dim folder = NewFolder()
        ' The two squares take ESSENCE values SAB and EPN in creation order. The later selection
        ' of object ID 2 relies on the second square, EPN, having that ID.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("ESSENCE", FieldType.String, 10)}, Square(0, 0, 10), Square(20, 0, 10))
        SetValues(stands, "ESSENCE", "SAB", "EPN")
        ' Exports the layer to a shapefile with the geoprocessing tool. The layer made next is
        ' backed by a .shp file, which is the kind the .sym window lists.
        Await Geoprocessing.ExecuteToolAsync("conversion.FeatureClassToShapefile", Geoprocessing.MakeValueArray(stands, folder))
        Dim shapefileLayer = CType(LayerFactory.Instance.CreateLayer(New Uri(Path.Combine(folder, "peuplements.shp")), map), FeatureLayer)
        ' Gives a polygon symbol whose red is r and whose green and blue are 0. The colour check
        ' below therefore expects 200, 0, 0 followed by an alpha of 255 for the SAB class.
        Dim symbol = Function(r As Integer) SymbolFactory.Instance.ConstructPolygonSymbol(ColorFactory.Instance.CreateRGBColor(r, 0, 0)).MakeSymbolReference()
        shapefileLayer.SetRenderer(New CIMUniqueValueRenderer With {.Fields = {"ESSENCE"}, .Groups = {New CIMUniqueValueGroup With {.Classes = {
            New CIMUniqueValueClass With {.Label = "Sapin", .Symbol = symbol(200), .Values = {New CIMUniqueValue With {.FieldValues = {"SAB"}}}},
            New CIMUniqueValueClass With {.Label = "Épinette", .Symbol = symbol(100), .Values = {New CIMUniqueValue With {.FieldValues = {"EPN"}}}}}}}})

        ' The window lists the shapefile layers only.
        AddInTests.LoadedModule()
        Await OnUi(Async Function()
                       ' The window is opened through the add-in's button plug-in, as a user would
                       ' open it. It is then looked up among the application's open windows.
                       Await Settle(Sub() FrameworkApplication.Click(CType(FrameworkApplication.CreatePlugIn("ArcGISPro_MeldeRio_ShowWndCreateSymFileForShapefile"), Contracts.Button)))
                       Dim wnd = System.Windows.Application.Current.Windows.OfType(Of ArcGISPro_MeldeRio.WndCreateSymFileForShapefile).Single()
                       ' The feature class layer peuplements is on the same map. A list holding
                       ' only the shapefile layer shows that layers not backed by a shapefile are
                       ' left out.
                       Assert.Equal({shapefileLayer}, wnd.ListOfLayers.Select(Function(l) l.FeatureLayer))
                   End Function)

        ' WriteSymFile is called directly, with False to cover every value. It returns the path of
        ' the file it wrote, which is read back and parsed as JSON.
        Dim sym = JObject.Parse(File.ReadAllText(ArcGISPro_MeldeRio.WndCreateSymFileForShapefile.WriteSymFile(shapefileLayer, folder, False)))
        ' The .sym file takes the shapefile's base name and is the only .sym file in the folder.
        Assert.Equal(Path.Combine(folder, "peuplements.sym"), Directory.GetFiles(folder, "*.sym").Single())
        Assert.Equal("ESSENCE", sym("field1").ToString())
        Assert.Equal({"SAB", "EPN"}, sym("uniqueValueInfos").Select(Function(v) v("value").ToString()))
        ' The first class, SAB, carries symbol(200), so its colour reads as red 200, green 0, blue
        ' 0, alpha 255.
        Assert.Equal({200, 0, 0, 255}, sym("uniqueValueInfos")(0)("symbol")("color").Select(Function(c) CInt(c)))
        Assert.Equal("esriSFS", sym("uniqueValueInfos")(0)("symbol")("type").ToString())

        ' With object ID 2 selected and True passed, only the class whose value that feature holds
        ' is written. That is EPN, labelled Épinette.
        shapefileLayer.Select(New QueryFilter With {.ObjectIDs = {2L}})
        sym = JObject.Parse(File.ReadAllText(ArcGISPro_MeldeRio.WndCreateSymFileForShapefile.WriteSymFile(shapefileLayer, folder, True)))
        Assert.Equal({"Épinette"}, sym("uniqueValueInfos").Select(Function(v) v("label").ToString()))
    End Function

    <Fact>
    Public Async Function ImportAndroidLayer_TheDroppedGeogsfIntoANewLayer_WithThePhotosItsFeaturesName() As Task
        Dim map = NewMap()
        Dim folder = NewFolder()
        Dim geogsf = MobileImportTests.WriteGeogsf(Path.Combine(folder, "releves.geogsf"), "releves")
        Using connection As New System.Data.SQLite.SQLiteConnection("Data Source=" & geogsf)
            connection.Open()
            ' The features table of the .geogsf file is updated through SQLite. It gives the sapin
            ' feature two photo names, but only p1.jpg is written to the photo folder.
            Using command As New System.Data.SQLite.SQLiteCommand("UPDATE features SET valvobex_photos = 'p1.jpg;absente.jpg' WHERE NOM = 'sapin'", connection)
                command.ExecuteNonQuery()
            End Using
        End Using
        Dim photos = Directory.CreateDirectory(Path.Combine(folder, "photos")).FullName
        File.WriteAllText(Path.Combine(photos, "p1.jpg"), "jpeg")
        Dim output = Directory.CreateDirectory(Path.Combine(folder, "sortie")).FullName

        Await OnUi(Async Function()
                       Dim wnd = Await ClickGalleryItem(Of ArcGISPro_MeldeRio.GSFNAV.Android.WndImportGSFNAVAndroid)("ArcGISPro_MeldeRio_GSFNAVAndroidGallery", 1)
                       ' Dropping the file on the box fills the box with the file's path, the way
                       ' a user's drag would.
                       FrameworkApplication.Drop(Element(Of TextBox)(wnd, "txtFile"), geogsf)
                       Assert.Equal(geogsf, Element(Of TextBox)(wnd, "txtFile").Text)
                       Element(Of TextBox)(wnd, "txtOutputLocation").Text = Path.Combine(folder, "import.gdb")
                       Element(Of TextBox)(wnd, "txtPhotos").Text = photos
                       Element(Of TextBox)(wnd, "txtPhotoAudioOutput").Text = output
                       Await wnd.RunAsync()
                   End Function)

        ' The new layer is found by the name passed to WriteGeogsf, and its NOM values keep the
        ' file's order.
        Dim imported = map.GetLayersAsFlattenedList().OfType(Of FeatureLayer).Single(Function(l) l.Name = "releves")
        Assert.Equal(New Object() {"sapin", "bouleau"}, Values(imported, "NOM"))
        ' Only p1.jpg reaches the output folder. The listed photo that was never written neither
        ' gets copied nor stops the import.
        Assert.Equal({"p1.jpg"}, Directory.GetFiles(output).Select(AddressOf Path.GetFileName))

        ' A photo folder that does not exist is refused before anything is imported.
        Dim noFolder As New ArcGISPro_MeldeRio.GSFNAV.Android.ImportAndroidTask(New ArcGISPro_MeldeRio.GSFNAV.Android.ImportAndroidTaskFileParameters(geogsf, Path.Combine(folder, "absent"), "", output), "x", Path.Combine(folder, "import.gdb"), Nothing)
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() noFolder.Execute())
    End Function

    <Fact>
    Public Async Function ImgItem_AddedToTheProject_AndDropsOfImgOrOneGeogsfOnly() As Task
        NewMap()
        AddInTests.LoadedModule()
        Dim folder = NewFolder()
        ' Creates an empty file of the given name in the test folder and returns its path. The
        ' files are empty, so only their names and count differ between the drops below.
        Dim file = Function(name As String)
                       Dim p = Path.Combine(folder, name)
                       System.IO.File.WriteAllText(p, "")
                       Return p
                   End Function
        Dim img = file("nord.img")

        ' The catalog's item of an .img file is the add-in's; selected, "Ajouter au projet" adds it to the project.
        ArcGIS.Desktop.Core.Project.SelectInCatalog(ArcGIS.Desktop.Core.ItemFactory.Instance.Create(img))
        FrameworkApplication.Click(CType(FrameworkApplication.CreatePlugIn("ArcGISPro_MeldeRio_AddToImg"), ArcGIS.Desktop.Framework.Contracts.Button))
        ' The button's work runs on the QueuedTask queue. Awaiting an empty QueuedTask.Run lets
        ' the work queued before it finish before the project items are read.
        Await ArcGIS.Desktop.Framework.Threading.Tasks.QueuedTask.Run(Sub()
                                                                      End Sub)
        ' Single shows that the project holds exactly one custom item, the one just added.
        Dim added = ArcGIS.Desktop.Core.Project.Current.GetItems(Of ArcGIS.Desktop.Core.CustomProjectItemBase)().Single()
        Assert.Equal({"nord.img", img, "ImgContainer"}, {added.OnGetInfo().Name, added.OnGetInfo().Path, added.OnGetInfo().Type})

        ' Several .img files, or one .geogsf, are taken by the drop handler; two .geogsf, or a mix, are not.
        Dim target As New TextBox()
        Assert.True(FrameworkApplication.Drop(target, img, file("sud.img")).Handled)
        Assert.True(FrameworkApplication.Drop(target, file("a.geogsf")).Handled)
        ' Two .geogsf files are refused, and so is a mix of .img and .geogsf; in both cases
        ' Handled stays False.
        Assert.False(FrameworkApplication.Drop(target, file("a.geogsf"), file("b.geogsf")).Handled)
        Assert.False(FrameworkApplication.Drop(target, img, file("a.geogsf")).Handled)
    End Function

End Class
