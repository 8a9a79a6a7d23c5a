Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.SQLite

Namespace GSFNAV.Windows
''' <summary>
''' The Windows handheld map: its template mobile caches (one folder per spatial reference, named
''' by its WKID, under Data\GSFNAV\Windows), the layer entries and legend symbols of an export.
''' The legend palette, the template's table names and the layer entries are not written yet.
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

    Public Shared Function GetTargetFeatureLayerNameInTemplate(shapeType As esriGeometryType, scaleEntry As ScaleEntry, priorityEntry As PriorityEntry) As String
        Throw New NotImplementedException("The template's table names are not written yet.")
    End Function

    Public Shared Function GetBestSymbolFromRuntimeSymbol(symbol As CIMSymbol, shapeType As esriGeometryType) As Task(Of SymbolEntry)
        Throw New NotImplementedException("The handheld legend palette is not written yet.")
    End Function

    Public Shared Function GenerateLayerEntries(layers As IEnumerable(Of Layer), window As System.Windows.Window) As Task(Of List(Of GSFNAVWindowsLayerEntry))
        Throw New NotImplementedException("The export's layer entries are not written yet.")
    End Function

End Class
End Namespace
