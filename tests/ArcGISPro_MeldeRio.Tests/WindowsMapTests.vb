Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Controls
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports Xunit

''' <summary>The Windows handheld map export, from the gallery item to the project folder.</summary>
Public Class WindowsMapTests

    ''' <summary>
    ''' Reads every row of the query with all of its columns, in reader order. Integer columns
    ''' arrive as Long and real columns as Double, so the assertions below compare with 5L and 0.0
    ''' rather than Integer or Single.
    ''' </summary>
    Private Shared Function Query(database As String, sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection As New SQLiteConnection("Data Source=" & database)
            connection.Open()
            Using command As New SQLiteCommand(sql, connection), reader = command.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    <Fact>
    Public Async Function ExportWindowsMap_LayersIntoTheTemplateCache_WithTheirColourAndLabel() As Task
        Dim map = NewMap()
        ' Two squares side by side. The extent asserted later, from x 0 to x 300, shows that they
        ' span x 0–100 and x 200–300.
        Dim stands = AddLayer(map, "peuplements", GeometryType.Polygon, {New Field("NOM", FieldType.String, 80)}, Square(0, 0, 100), Square(200, 0, 100))
        ' The second label is 60 characters long, which is ten more than the 50-character limit
        ' that the cache check below expects.
        SetValues(stands, "NOM", "Érablière", New String("x"c, 60))
        ' One simple renderer with a single red fill, so the layer gets one colour entry in the
        ' window and both features get the same COULEUR.
        stands.SetRenderer(New CIMSimpleRenderer With {.Symbol = SymbolFactory.Instance.ConstructPolygonSymbol(ColorFactory.Instance.CreateRGBColor(230, 10, 10)).MakeSymbolReference()})
        ' A fresh temporary folder for each run. The project folder "Forêt" is then created under
        ' it for the first time here, and the second export at the end finds it already present.
        Dim output = Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "windows_" & Guid.NewGuid().ToString("N"))).FullName

        Await OnUi(Async Function()
                       ' Opens the export window from the first item of the gallery. The window's
                       ' controls are set inside OnUi, below.
                       Dim wnd = Await ClickGalleryItem(Of WndExportGSFNAVWindows)("ArcGISPro_MeldeRio_GSFNAVWindowsGallery", 0)
                       ' The map has one layer, so there is exactly one entry.
                       Dim entry = wnd.LayerEntries.Single()
                       Assert.Equal("Rouge", entry.SymbolEntry.Label)
                       ' The label field, scale 20000 and High priority chosen here end up
                       ' together in the cache table name Polygones_20000_High.
                       entry.LabelEntry = entry.LabelEntries.OfType(Of FieldLabelEntry).Single(Function(l) l.Label = "NOM")
                       entry.ScaleEntry = GSFNAVWindows.ScaleEntries.OfType(Of ValueScaleEntry).First(Function(s) s.Value = 20000)
                       entry.PriorityEntry = GSFNAVWindows.PriorityEntries.First(Function(p) p.Value = PriorityValue.High)
                       ' txtName names both the project folder and the .nav file inside it.
                       Element(Of TextBox)(wnd, "txtName").Text = "Forêt"
                       Element(Of TextBox)(wnd, "txtOutput").Text = output
                       ' Awaited so that every file of the project is written before the
                       ' assertions read it.
                       Await wnd.RunAsync()
                   End Function)

        Dim project = IO.Path.Combine(output, "Forêt")
        Assert.True(File.Exists(IO.Path.Combine(project, "Forêt.nav")))
        ' The file holds two lines, 150 and 50, which equal the middle of the squares' x range
        ' (0–300) and of their y range as drawn.
        Assert.Equal({"150", "50"}, File.ReadAllLines(IO.Path.Combine(project, "LastPosi.valvobex")))
        Dim cache = IO.Path.Combine(project, "MobileCache.db")
        Dim layer = Query(cache, "SELECT name, shape_type, feature_count, xmin, xmax FROM Layers").Single()
        ' feature_count 2 is the two squares, and xmin/xmax 0 and 300 are their combined extent.
        Assert.Equal(New Object() {"Polygones_20000_High", 5L, 2L, 0.0, 300.0}, layer)
        ' The colour is the palette's nearest; labels are cut at 50 characters.
        Assert.Equal({New Object() {"Rouge", "Érablière"}, New Object() {"Rouge", New String("x"c, 50)}},
                     Query(cache, "SELECT COULEUR, ident FROM Polygones_20000_High"))

        ' The same project cannot be written twice in one place.
        Dim again As New ExportGSFNAVWindowsTask(Await ArcGIS.Desktop.Framework.Threading.Tasks.QueuedTask.Run(Function() GSFNAVWindows.GenerateLayerEntries(map.Layers, Nothing)),
                                                 output, "Forêt", False, Projected, map.CalculateFullExtent(), Nothing)
        ' The layer entries for this task are built inside QueuedTask.Run, where Pro's map layers
        ' are read. Execute is passed as a lambda so that ThrowsAsync can observe the failed task.
        Await Assert.ThrowsAsync(Of ApplicationException)(Function() again.Execute())
    End Function

End Class
