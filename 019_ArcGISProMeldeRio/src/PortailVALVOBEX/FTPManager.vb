Imports System.Threading
Imports ArcGISPro_MeldeRio.FTP
Imports Renci.SshNet.Sftp

Namespace PortailVALVOBEX
''' <summary>
''' Transfers of the portal's file server (SFTP): maps and basemaps sent up, field files listed and
''' fetched. The server's folder layout is not known here, so the transfers are not written yet;
''' each call says so.
''' </summary>
Public Class FTPManager

    ''' <summary>Kind of map sent to the server, for the field program that reads it.</summary>
    Public Enum FileType
        GsflogMap
        DALNORELMobileProMap
    End Enum

    Public Shared Function ExportMapToFTP(filePath As String, fileType As FileType, pwd As String, cancellationToken As CancellationToken, progress As Action(Of Integer)) As Task
        Throw New NotImplementedException(NotWritten)
    End Function

    Public Shared Function ExportBasemapToFTP(filePath As String, userName As String, progress As Action(Of Integer), cancellationToken As CancellationToken?) As Task
        Throw New NotImplementedException(NotWritten)
    End Function

    Public Shared Function GetVALVOBEXMobileFilesOnFTP(pwd As String, deviceEmail As String) As Task(Of List(Of ISftpFile))
        Throw New NotImplementedException(NotWritten)
    End Function

    Public Shared Function GetFilesOnFTP(pwd As String) As Task(Of List(Of FtpEntry))
        Throw New NotImplementedException(NotWritten)
    End Function

    Public Shared Function DownloadFileFromFTP(pwd As String, entry As FtpEntry, localPath As String, cancellationToken As CancellationToken) As Task
        Throw New NotImplementedException(NotWritten)
    End Function

    Private Const NotWritten As String = "The portal's file server transfers are not written yet."

End Class
End Namespace
