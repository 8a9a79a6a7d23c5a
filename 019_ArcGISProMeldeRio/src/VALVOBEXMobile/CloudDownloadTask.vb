Imports System.Windows
Imports ArcGISPro_MeldeRio.FTP
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports ArcGISPro_MeldeRio.Processing

Namespace VALVOBEXMobile
''' <summary>
''' Fetches the handheld files at the given server paths into a local folder. A file that fails is
''' noted in DownloadErrors (server path, error) and the others go on; OutputPaths gives each fetched
''' file's local path by its server path.
''' </summary>
Public Class CloudDownloadTask
    Inherits ProcessingTask

    Private ReadOnly _pwd As String
    Private ReadOnly _paths As List(Of String)
    Private ReadOnly _outputFolder As String

    Public ReadOnly Property DownloadErrors As New Dictionary(Of String, Exception)
    Public ReadOnly Property OutputPaths As New Dictionary(Of String, String)

    Public Sub New(pwd As String, paths As List(Of String), outputFolder As String, callerWindow As Window)
        MyBase.New(callerWindow)
        _pwd = pwd
        _paths = paths
        _outputFolder = outputFolder
    End Sub

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.Téléchargement
        End Get
    End Property

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        TaskProgress.MaxNumberOfSteps = _paths.Count
        TaskProgress.ResetStep()
        For Each path In _paths
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            Dim fileName = IO.Path.GetFileName(path)
            TaskProgress.Status = fileName
            Dim localPath = IO.Path.Combine(_outputFolder, fileName)
            Try
                Await FTPManager.DownloadFileFromFTP(_pwd, New FtpEntry() With {.FullName = path, .FileName = fileName}, localPath, If(TaskProgress.CancellationTokenSource?.Token, Nothing))
                OutputPaths(path) = localPath
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                DownloadErrors(path) = ex
            End Try
            TaskProgress.PerformStep()
        Next
    End Function

End Class
End Namespace
