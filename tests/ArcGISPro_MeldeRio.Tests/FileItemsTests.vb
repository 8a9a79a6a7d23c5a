Imports System.IO
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Mapping
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The add-in's jobs on files: the .sym file of a shapefile.</summary>
Public Class FileItemsTests

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "meldeRio_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Async Function SymFile_TheShapefileLayersRendererAsJson_OnlyTheSelectedValuesWhenAsked() As Task
        Dim map = NewMap()
        Dim folder = NewFolder()
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("ESSENCE", FieldType.String, 10)}, Square(0, 0, 10), Square(20, 0, 10))
        SetValues(stands, "ESSENCE", "SAB", "EPN")
        Await Geoprocessing.ExecuteToolAsync("conversion.FeatureClassToShapefile", Geoprocessing.MakeValueArray(stands, folder))
        Dim shapefileLayer = CType(LayerFactory.Instance.CreateLayer(New Uri(Path.Combine(folder, "peuplements.shp")), map), FeatureLayer)
        Dim symbol = Function(r As Integer) SymbolFactory.Instance.ConstructPolygonSymbol(ColorFactory.Instance.CreateRGBColor(r, 0, 0)).MakeSymbolReference()
        shapefileLayer.SetRenderer(New CIMUniqueValueRenderer With {.Fields = {"ESSENCE"}, .Groups = {New CIMUniqueValueGroup With {.Classes = {
            New CIMUniqueValueClass With {.Label = "Sapin", .Symbol = symbol(200), .Values = {New CIMUniqueValue With {.FieldValues = {"SAB"}}}},
            New CIMUniqueValueClass With {.Label = "Épinette", .Symbol = symbol(100), .Values = {New CIMUniqueValue With {.FieldValues = {"EPN"}}}}}}}})

        ' The window lists the shapefile layers only.
        AddInTests.LoadedModule()
        Await OnUi(Async Function()
                       Await Settle(Sub() FrameworkApplication.Click(CType(FrameworkApplication.CreatePlugIn("ArcGISPro_MeldeRio_ShowWndCreateSymFileForShapefile"), Contracts.Button)))
                       Dim wnd = System.Windows.Application.Current.Windows.OfType(Of ArcGISPro_MeldeRio.WndCreateSymFileForShapefile).Single()
                       Assert.Equal({shapefileLayer}, wnd.ListOfLayers.Select(Function(l) l.FeatureLayer))
                   End Function)

        Dim sym = JObject.Parse(File.ReadAllText(ArcGISPro_MeldeRio.WndCreateSymFileForShapefile.WriteSymFile(shapefileLayer, folder, False)))
        Assert.Equal(Path.Combine(folder, "peuplements.sym"), Directory.GetFiles(folder, "*.sym").Single())
        Assert.Equal("ESSENCE", sym("field1").ToString())
        Assert.Equal({"SAB", "EPN"}, sym("uniqueValueInfos").Select(Function(v) v("value").ToString()))
        Assert.Equal({200, 0, 0, 255}, sym("uniqueValueInfos")(0)("symbol")("color").Select(Function(c) CInt(c)))
        Assert.Equal("esriSFS", sym("uniqueValueInfos")(0)("symbol")("type").ToString())

        shapefileLayer.Select(New QueryFilter With {.ObjectIDs = {2L}})
        sym = JObject.Parse(File.ReadAllText(ArcGISPro_MeldeRio.WndCreateSymFileForShapefile.WriteSymFile(shapefileLayer, folder, True)))
        Assert.Equal({"Épinette"}, sym("uniqueValueInfos").Select(Function(v) v("label").ToString()))
    End Function

End Class
