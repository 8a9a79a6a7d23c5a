' Runs one upload of a file to the FTP server as a processing task. The constructor stores the
' file path, file type and password, and execution passes them to FTPManager.ExportMapToFTP along
' with this task's cancellation token and step reporter.
Imports System.Threading
Imports System.Windows

Namespace PortailVALVOBEX
    Public Class UploadFileTask
        Inherits Processing.ProcessingTask

        Public ReadOnly Property FilePath As String

        Public ReadOnly Property FileType As FTPManager.FileType

        Public ReadOnly Property PWD As String

        Public Sub New(filePath As String, fileType As FTPManager.FileType, pwd As String, callerWindow As Window)
            MyBase.New(callerWindow, False)
            _FilePath = filePath
            _FileType = fileType
            _PWD = pwd
        End Sub

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return My.Resources.TéléversementDuFichierVersLeCloud
            End Get
        End Property

        Protected Overrides Sub Validate()
            'Nothing to do
        End Sub

        Protected Overrides Sub CleanUpAfterException()
            'Nothing to clean up
        End Sub

        Protected Overrides Async Function ExecuteProcessAsync() As Task

            ' The export gets the task's cancellation token and its SetStep method, so it can
            ' observe cancellation and report its steps through this task's progress.
            Await FTPManager.ExportMapToFTP(FilePath, FileType, PWD, TaskProgress.CancellationTokenSource.Token, AddressOf TaskProgress.SetStep)
        End Function

    End Class

End Namespace
