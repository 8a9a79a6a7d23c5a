Imports System.Windows
Imports ArcGISPro_MeldeRio.Processing

Namespace GSFNAV.Windows
''' <summary>
''' Imports a Windows handheld .geogsf file into a table of a geodatabase. Reading the file is not
''' written yet.
''' </summary>
Public Class ImportGSFNAVWindowsGeogsfTask
    Inherits ProcessingTask

    Private ReadOnly _geogsfPath As String
    Private ReadOnly _tableName As String
    Private ReadOnly _geodatabasePath As String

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

    Protected Overrides Function ExecuteProcessAsync() As Task
        Throw New NotImplementedException("Reading a Windows .geogsf file is not written yet.")
    End Function

End Class
End Namespace
