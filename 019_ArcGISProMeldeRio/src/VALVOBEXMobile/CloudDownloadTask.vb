Imports System.Windows
Imports ArcGISPro_MeldeRio.FTP

Namespace VALVOBEXMobile
''' <summary>The handheld files at the given server paths, fetched into a local folder like any server file.</summary>
Public Class CloudDownloadTask
    Inherits FTPDownloadTask

    Public Sub New(pwd As String, paths As List(Of String), outputFolder As String, callerWindow As Window)
        MyBase.New(pwd, paths.Select(Function(p) New FtpEntry() With {.FullName = p, .FileName = IO.Path.GetFileName(p)}).ToList(), outputFolder, callerWindow)
    End Sub

End Class
End Namespace
