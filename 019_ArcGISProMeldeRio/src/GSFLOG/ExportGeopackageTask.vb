Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.Toolbox
Imports ArcGIS.Desktop.Core.Geoprocessing

Namespace GSFLOG
''' <summary>
''' Writes the layers to transfer (or their selection) into a GeoPackage, the source of the
''' basemap's vector tiles: a new GeoPackage, then each layer copied into it (host tools).
''' </summary>
Public Class ExportGeopackageTask
    Inherits ProcessingTask

    Private ReadOnly _geopackagePath As String
    Private ReadOnly _layers As List(Of AndroidLayer)
    Private ReadOnly _useSelection As Boolean

    Public Sub New(geopackagePath As String, layers As List(Of AndroidLayer), useSelection As Boolean, map As Map, callerWindow As Window)
        MyBase.New(callerWindow)
        _geopackagePath = geopackagePath
        _layers = layers
        _useSelection = useSelection
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return IO.Path.GetFileName(_geopackagePath)
        End Get
    End Property

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Dim token = If(TaskProgress.CancellationTokenSource?.Token, System.Threading.CancellationToken.None)
        TaskProgress.Status = TaskDisplayName
        Await New ToolboxManager(New ToolboxManager.CreateSQLiteDatabase(_geopackagePath), Nothing, token, GPExecuteToolFlags.None).ExecuteAsync()
        TaskProgress.MaxNumberOfSteps = _layers.Count
        For Each layer In _layers
            TaskProgress.SubStatus = layer.FeatureLayer.Name
            ' Without the selection, the whole layer is copied (the tool copies a layer's selection).
            If Not _useSelection Then layer.FeatureLayer.ClearSelection()
            Await New ToolboxManager(New ToolboxManager.FeatureClassToGeodatabase(layer.FeatureLayer, _geopackagePath), Nothing, token, GPExecuteToolFlags.None).ExecuteAsync()
            TaskProgress.PerformStep()
        Next
    End Function

End Class
End Namespace
