Imports System.Collections.Concurrent
Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing

Namespace GSFNAV.Android
''' <summary>
''' Imports the features of a handheld .geogsf file (its "features" table) into a new layer of a
''' geodatabase or into an existing layer, with its photos and audio when asked. Reading the
''' file's rows into features is not written yet.
''' </summary>
Public Class ImportAndroidTask
    Inherits CreateOrUpdateFeatureLayerProcessingTask

    Protected ReadOnly TaskParameters As ImportAndroidTaskParameters

    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputName As String, geodatabasePath As String, callerWindow As Window)
        MyBase.New(outputName, geodatabasePath, callerWindow)
        Me.TaskParameters = taskParameters
    End Sub

    Public Sub New(taskParameters As ImportAndroidTaskParameters, outputFeatureLayerReference As FeatureLayer, callerWindow As Window)
        MyBase.New(outputFeatureLayerReference, callerWindow)
        Me.TaskParameters = taskParameters
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.ImporterCoucheGSFNAVAndroid
        End Get
    End Property

    Protected Overrides Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))
        Throw New NotImplementedException("Reading a .geogsf file's features is not written yet.")
    End Function

End Class
End Namespace
