Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.SQLite

Namespace GSFNAV.Windows
''' <summary>
''' The Windows handheld map: its template mobile caches (one folder per spatial reference, named
''' by its WKID, under Data\GSFNAV\Windows), the layer entries and legend symbols of an export.
''' The handheld program draws each feature with a colour of its palette (the feature's COULEUR)
''' and keeps its layers in the template's tables, one for each geometry, scale and priority.
''' </summary>
Public Class GSFNAVWindows

    Public Shared ReadOnly Property TemplatesPath As String
        Get
            Return IO.Path.Combine(FileHelper.File.ApplicationPath, "Data", "GSFNAV", "Windows")
        End Get
    End Property

    ''' <summary>WKIDs that have a template mobile cache.</summary>
    Public Shared ReadOnly Property ValidWkids As List(Of Integer)
        Get
            If Not IO.Directory.Exists(TemplatesPath) Then Return New List(Of Integer)
            Dim wkid As Integer
            Return IO.Directory.GetDirectories(TemplatesPath).Select(Function(d) IO.Path.GetFileName(d)).
                Where(Function(n) Integer.TryParse(n, wkid)).Select(Function(n) Integer.Parse(n)).OrderBy(Function(w) w).ToList()
        End Get
    End Property

    Public Shared Function IsSpatialReferenceValid(wkid As Integer) As Boolean
        Return ValidWkids.Contains(wkid)
    End Function

    Public Shared Function GetTemplateMobileCachePath(wkid As Integer) As String
        Return IO.Path.Combine(TemplatesPath, wkid.ToString())
    End Function

    ''' <summary>A waypoint file of the Windows program holds a waypoint table.</summary>
    Public Shared Function IsWaypointGeogsf(geogsfPath As String) As Boolean
        Try
            Return SQLiteEditor.GetListOfTableNames(geogsfPath).Any(Function(t) String.Equals(t, GeogsfType.Waypoint.ToString(), StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The scales a layer can be shown from (none: always shown).</summary>
    Public Shared ReadOnly Property ScaleEntries As New List(Of ScaleEntry) From {
        New NoneScaleEntry(), New ValueScaleEntry(5000), New ValueScaleEntry(10000), New ValueScaleEntry(20000), New ValueScaleEntry(50000), New ValueScaleEntry(100000)}

    Public Shared ReadOnly Property PriorityEntries As New List(Of PriorityEntry) From {
        New PriorityEntry(PriorityValue.High), New PriorityEntry(PriorityValue.Low), New PriorityEntry(PriorityValue.None)}

    ''' <summary>The handheld program's colours, by the name a feature's COULEUR holds.</summary>
    Public Shared ReadOnly Property Palette As New Dictionary(Of String, System.Drawing.Color) From {
        {"Noir", System.Drawing.Color.FromArgb(0, 0, 0)}, {"Blanc", System.Drawing.Color.FromArgb(255, 255, 255)},
        {"Rouge", System.Drawing.Color.FromArgb(255, 0, 0)}, {"Vert", System.Drawing.Color.FromArgb(0, 160, 0)},
        {"Bleu", System.Drawing.Color.FromArgb(0, 0, 255)}, {"Jaune", System.Drawing.Color.FromArgb(255, 255, 0)},
        {"Orange", System.Drawing.Color.FromArgb(255, 140, 0)}, {"Brun", System.Drawing.Color.FromArgb(140, 80, 20)},
        {"Gris", System.Drawing.Color.FromArgb(128, 128, 128)}, {"Mauve", System.Drawing.Color.FromArgb(150, 0, 200)},
        {"Cyan", System.Drawing.Color.FromArgb(0, 200, 255)}, {"Rose", System.Drawing.Color.FromArgb(255, 120, 200)}}

    ''' <summary>The template's table for a geometry, scale and priority: "Polygones_20000_High", "Points_0_None".</summary>
    Public Shared Function GetTargetFeatureLayerNameInTemplate(shapeType As esriGeometryType, scaleEntry As ScaleEntry, priorityEntry As PriorityEntry) As String
        Dim geometry As String
        Select Case shapeType
            Case esriGeometryType.esriGeometryPoint : geometry = "Points"
            Case esriGeometryType.esriGeometryPolyline : geometry = "Lignes"
            Case esriGeometryType.esriGeometryPolygon : geometry = "Polygones"
            Case Else : Throw New NotSupportedException(shapeType.ToString())
        End Select
        Dim scale = If(TypeOf scaleEntry Is ValueScaleEntry, CType(scaleEntry, ValueScaleEntry).Value, 0)
        Dim priority = If(priorityEntry?.Value, PriorityValue.None)
        Return $"{geometry}_{scale}_{priority}"
    End Function

    ''' <summary>The palette's colour nearest to the symbol's (black when it has none), as the legend entry of its geometry.</summary>
    Public Shared Function GetBestSymbolFromRuntimeSymbol(symbol As CIMSymbol, shapeType As esriGeometryType) As Task(Of SymbolEntry)
        Dim rgb = TryCast(symbol?.GetColor(), CIMRGBColor)
        Dim wanted = If(rgb Is Nothing, System.Drawing.Color.Black, System.Drawing.Color.FromArgb(CInt(rgb.R), CInt(rgb.G), CInt(rgb.B)))
        Dim best = Palette.OrderBy(Function(c) (CInt(c.Value.R) - wanted.R) ^ 2 + (CInt(c.Value.G) - wanted.G) ^ 2 + (CInt(c.Value.B) - wanted.B) ^ 2).First()
        Dim layers = If(TryCast(symbol, CIMMultiLayerSymbol)?.SymbolLayers, New CIMSymbolLayer() {})
        Dim entry As SymbolEntry
        Select Case shapeType
            Case esriGeometryType.esriGeometryPoint
                entry = New PointSymbolEntry(best.Key, New PointSymbol(best.Value, If(layers.OfType(Of CIMMarker).FirstOrDefault()?.Size, 6), Nothing))
            Case esriGeometryType.esriGeometryPolyline
                entry = New PolylineSymbolEntry(best.Key, New PolylineSymbol(best.Value, If(layers.OfType(Of CIMStroke).FirstOrDefault()?.Width, 1), False))
            Case Else
                entry = New PolygonSymbolEntry(best.Key, New PolygonSymbol(best.Value))
        End Select
        Return Task.FromResult(entry)
    End Function

    ''' <summary>
    ''' An entry for each point, line and polygon layer, exported, with its renderer and legend symbol
    ''' (the palette's nearest colour, or its unique values). Runs on the host's worker thread.
    ''' </summary>
    Public Shared Async Function GenerateLayerEntries(layers As IEnumerable(Of Layer), window As System.Windows.Window) As Task(Of List(Of GSFNAVWindowsLayerEntry))
        Dim entries As New List(Of GSFNAVWindowsLayerEntry)
        For Each layer In layers.OfType(Of FeatureLayer)()
            If layer.ShapeType <> esriGeometryType.esriGeometryPoint AndAlso layer.ShapeType <> esriGeometryType.esriGeometryPolyline AndAlso layer.ShapeType <> esriGeometryType.esriGeometryPolygon Then Continue For
            Dim entry As New GSFNAVWindowsLayerEntry(layer, ScaleEntries, PriorityEntries, True) With {.Renderer = layer.GetRenderer()}
            If TypeOf entry.Renderer Is CIMUniqueValueRenderer Then
                entry.SymbolEntry = New UniqueValuesSymbolEntry(CType(entry.Renderer, CIMUniqueValueRenderer))
            Else
                entry.SymbolEntry = Await GetBestSymbolFromRuntimeSymbol(TryCast(entry.Renderer, CIMSimpleRenderer)?.Symbol?.Symbol, layer.ShapeType)
            End If
            entries.Add(entry)
        Next
        Return entries
    End Function

End Class
End Namespace
