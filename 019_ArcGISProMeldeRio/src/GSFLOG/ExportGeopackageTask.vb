Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.Processing

Namespace GSFLOG
''' <summary>
''' Writes the layers to transfer (or their selection) into a GeoPackage, the source of the
''' basemap's vector tiles. Not written yet.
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

    Protected Overrides Function ExecuteProcessAsync() As Task
        Throw New NotImplementedException("The GeoPackage export is not written yet.")
    End Function

End Class
End Namespace
