Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.SQLite
Imports ArcGISPro_MeldeRio.Toolbox

Namespace GSFNAV.Windows
''' <summary>
''' Imports the waypoints of a Windows handheld .geogsf file (its Waypoint table: X_coord and
''' Y_coord in the spatial reference of its valvobex_prj_wkid, WGS 84 when it has none, and the
''' other columns as attributes) as a point feature class of a geodatabase, added to the map.
''' </summary>
Public Class ImportGSFNAVWindowsGeogsfTask
    Inherits ProcessingTask

    Private ReadOnly _geogsfPath As String
    Private ReadOnly _tableName As String
    Private ReadOnly _geodatabasePath As String

    ''' <summary>
    ''' tableName names both the new feature class and the path the layer is made from.
    ''' </summary>
    Public Sub New(geogsfPath As String, tableName As String, geodatabasePath As String, callerWindow As Window)
        MyBase.New(callerWindow)
        _geogsfPath = geogsfPath
        _tableName = tableName
        _geodatabasePath = geodatabasePath
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return IO.Path.GetFileName(_geogsfPath)
        End Get
    End Property

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Sub Validate()
        ' Only the Waypoint table's presence is checked; its columns are first read in
        ' ExecuteProcessAsync.
        If Not GSFNAVWindows.IsWaypointGeogsf(_geogsfPath) Then Throw New ApplicationException(My.Resources.LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableWaypoint & vbNewLine & _geogsfPath)
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        TaskProgress.Status = TaskDisplayName
        ' The whole Waypoint table is read into memory at once.
        Dim waypoints = SQLiteEditor.ExecuteReadOnlyQuery("SELECT * FROM " & GeogsfType.Waypoint.ToString(), _geogsfPath)
        Dim wkidColumn = waypoints.Columns.Contains("valvobex_prj_wkid")
        ' The WKID comes from the first row when the column exists and is not null; otherwise 4326
        ' is used, e.g. for an empty table.
        Dim spatialReference = SpatialReferenceBuilder.CreateSpatialReference(If(wkidColumn AndAlso waypoints.Rows.Count > 0 AndAlso Not IsDBNull(waypoints.Rows(0)("valvobex_prj_wkid")), CInt(waypoints.Rows(0)("valvobex_prj_wkid")), 4326))

        ' The point feature class is made by the toolbox, with the task's cancellation token when
        ' there is one.
        Await New ToolboxManager(New ToolboxManager.CreateFeatureclass(_geodatabasePath, _tableName, GeometryType.Point, spatialReference), Nothing, If(TaskProgress.CancellationTokenSource?.Token, System.Threading.CancellationToken.None), GPExecuteToolFlags.None).ExecuteAsync()
        Dim layer = CType(LayerFactory.Instance.CreateLayer(New Uri(IO.Path.Combine(_geodatabasePath, _tableName)), Map), FeatureLayer)

        ' Double and Single map to Double, Long and Integer to Integer, and every other type,
        ' Int16 and dates included, to String of length 255; X_coord, Y_coord and
        ' valvobex_prj_wkid become attributes too.
        Dim fields = waypoints.Columns.Cast(Of DataColumn).
            Select(Function(c) New FeatureClassFieldPairing(If(c.DataType Is GetType(Double) OrElse c.DataType Is GetType(Single), FieldType.Double, If(c.DataType Is GetType(Long) OrElse c.DataType Is GetType(Integer), FieldType.Integer, FieldType.String)), c.ColumnName, 255)).ToList()
        ' Output names equal the column names, so each dictionary below is keyed by the column
        ' name.
        fields.ForEach(Sub(f) f.SetOutputFieldName(f.InputFieldName))
        Await FeatureClassHelper.FeatureClassHelper.AddFieldsToFeatureClass(fields, layer)

        ' One edit operation holds every point, so they are written by a single execute;
        ' ShowModalMessageAfterFailure is off because the failure message goes into the exception
        ' below.
        Dim edit As New EditOperation With {.Name = TaskDisplayName, .ShowModalMessageAfterFailure = False}
        TaskProgress.MaxNumberOfSteps = waypoints.Rows.Count
        For Each row As DataRow In waypoints.Rows
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.PerformStep()
            Dim attributes = fields.ToDictionary(Function(f) f.OutputFieldName, Function(f) If(IsDBNull(row(f.InputFieldName)), Nothing, row(f.InputFieldName)))
            ' CDbl throws when X_coord or Y_coord is null, which ends the import before anything
            ' is written.
            edit.Create(layer, MapPointBuilderEx.CreateMapPoint(CDbl(row("X_coord")), CDbl(row("Y_coord")), spatialReference), attributes)
        Next
        ' With no rows the operation is empty and is not executed, leaving an empty feature class
        ' on the map.
        If Not edit.IsEmpty AndAlso Not Await edit.ExecuteAsync() Then
            Throw New ApplicationException(My.Resources.LAjoutDesEntitésNAPasFonctionné & vbNewLine & vbNewLine & edit.ErrorMessage)
        End If
    End Function

End Class
End Namespace
