Imports System.Windows
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports ArcGISPro_MeldeRio.Processing

Namespace FTP
''' <summary>
''' Fetches the chosen server files into a local folder. A file that fails is noted in
''' DownloadErrors (server path, error) and the others go on; OutputPaths gives each fetched file's
''' local path by its server path.
''' </summary>
Public Class FTPDownloadTask
    Inherits ProcessingTask

    Private ReadOnly _pwd As String
    Private ReadOnly _entries As List(Of FtpEntry)
    Private ReadOnly _outputFolder As String

    Public ReadOnly Property DownloadErrors As New Dictionary(Of String, Exception)
    Public ReadOnly Property OutputPaths As New Dictionary(Of String, String)

    Public Sub New(pwd As String, entries As List(Of FtpEntry), outputFolder As String, callerWindow As Window)
        MyBase.New(callerWindow)
        _pwd = pwd
        _entries = entries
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
        TaskProgress.MaxNumberOfSteps = _entries.Count
        TaskProgress.ResetStep()
        For Each entry In _entries
            TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()
            TaskProgress.Status = entry.FileName
            Dim localPath = IO.Path.Combine(_outputFolder, entry.FileName)
            Try
                Await FTPManager.DownloadFileFromFTP(_pwd, entry, localPath, If(TaskProgress.CancellationTokenSource?.Token, Global.System.Threading.CancellationToken.None))
                OutputPaths(entry.FullName) = localPath
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                DownloadErrors(entry.FullName) = ex
            End Try
            TaskProgress.PerformStep()
        Next
    End Function

End Class
End Namespace
