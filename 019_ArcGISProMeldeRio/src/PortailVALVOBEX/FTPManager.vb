Imports System.IO
Imports System.Threading
Imports ArcGISPro_MeldeRio.FTP
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Namespace PortailVALVOBEX
''' <summary>
''' Transfers of the portal's file server (SFTP, at the FTPHost, FTPPort and FTPUser settings,
''' signed in with the private key of FTPKeyFile; no user means the one running). Each client has
''' its folder on the server (the pwd the portal gives, GetPWD), from the session's start folder:
''' basemaps and image tiles of the field programs in "basemaps" (DALNOREL Mobile Pro's in
''' "dalnorelmobilepro"), the machines' files in "machines/{id}_{name}/{group}", the VALVOBEX Mobile
''' devices' exports in "devices/{email}". Progress is told in percent.
''' </summary>
Public Class FTPManager

    ''' <summary>Kind of map sent to the server, for the field program that reads it.</summary>
    Public Enum FileType
        GsflogMap
        DALNORELMobileProMap
    End Enum

    Private Const BasemapsFolder As String = "basemaps"
    Private Const DALNORELMobileProFolder As String = "dalnorelmobilepro"
    Private Const MachinesFolder As String = "machines"
    Private Const DevicesFolder As String = "devices"

    Public Shared Function ExportMapToFTP(filePath As String, fileType As FileType, pwd As String, cancellationToken As CancellationToken, progress As Action(Of Integer)) As Task
        Dim folder = If(fileType = FileType.DALNORELMobileProMap, DALNORELMobileProFolder, BasemapsFolder)
        Return Task.Run(Sub() Upload(filePath, pwd & "/" & folder, progress, cancellationToken))
    End Function

    Public Shared Function ExportBasemapToFTP(filePath As String, userName As String, progress As Action(Of Integer), cancellationToken As CancellationToken?) As Task
        Return Task.Run(Sub() Upload(filePath, userName & "/" & BasemapsFolder, progress, cancellationToken.GetValueOrDefault()))
    End Function

    ''' <summary>The export files of a VALVOBEX Mobile device; Nothing when the device has no folder.</summary>
    Public Shared Function GetVALVOBEXMobileFilesOnFTP(pwd As String, deviceEmail As String) As Task(Of List(Of ISftpFile))
        Return Task.Run(Function()
                            Using client = Connect()
                                Dim folder = $"{pwd}/{DevicesFolder}/{deviceEmail}"
                                If Not client.Exists(folder) Then Return Nothing
                                Return client.ListDirectory(folder).Where(Function(f) f.IsRegularFile).ToList()
                            End Using
                        End Function)
    End Function

    ''' <summary>The machines' files, each with its machine (id and name), its group and its date.</summary>
    Public Shared Function GetFilesOnFTP(pwd As String) As Task(Of List(Of FtpEntry))
        Return Task.Run(Function()
                            Dim entries As New List(Of FtpEntry)
                            Using client = Connect()
                                Dim root = $"{pwd}/{MachinesFolder}"
                                If Not client.Exists(root) Then Return entries
                                For Each machine In client.ListDirectory(root).Where(Function(f) f.IsDirectory AndAlso f.Name.Contains("_"c))
                                    Dim separator = machine.Name.IndexOf("_"c)
                                    Dim machineID As Integer
                                    If Not Integer.TryParse(machine.Name.Substring(0, separator), machineID) Then Continue For
                                    For Each group In client.ListDirectory(machine.FullName).Where(Function(f) f.IsDirectory AndAlso f.Name <> "." AndAlso f.Name <> "..")
                                        For Each file In client.ListDirectory(group.FullName).Where(Function(f) f.IsRegularFile)
                                            entries.Add(New FtpEntry With {.FullName = file.FullName, .FileName = file.Name, .FileSize = file.Length, .LogDate = file.LastWriteTime,
                                                                           .MachineID = machineID, .MachineName = machine.Name.Substring(separator + 1), .Group = group.Name})
                                        Next
                                    Next
                                Next
                            End Using
                            Return entries
                        End Function)
    End Function

    Public Shared Function DownloadFileFromFTP(pwd As String, entry As FtpEntry, localPath As String, cancellationToken As CancellationToken) As Task
        Return Task.Run(Sub()
                            Using client = Connect()
                                Try
                                    Using source = client.OpenRead(entry.FullName), target = File.Create(localPath)
                                        Copy(source, target, source.Length, Nothing, cancellationToken)
                                    End Using
                                Catch ex As OperationCanceledException
                                    File.Delete(localPath)
                                    Throw
                                End Try
                            End Using
                        End Sub)
    End Function

    ''' <summary>A session with the file server; a server that can't be reached is told as such.</summary>
    Private Shared Function Connect() As SftpClient
        Dim user = If(String.IsNullOrEmpty(My.Settings.FTPUser), Environment.UserName, My.Settings.FTPUser)
        Try
            Dim client As New SftpClient(New ConnectionInfo(My.Settings.FTPHost, My.Settings.FTPPort, user, New PrivateKeyAuthenticationMethod(user, New PrivateKeyFile(My.Settings.FTPKeyFile))))
            client.Connect()
            Return client
        Catch ex As Exception When TypeOf ex Is Renci.SshNet.Common.SshException OrElse TypeOf ex Is Net.Sockets.SocketException OrElse TypeOf ex Is IOException
            Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuCloud & vbNewLine & ex.Message, ex)
        End Try
    End Function

    ''' <summary>Sends the file into the folder (made when missing); a transfer cancelled or failed leaves no file there.</summary>
    Private Shared Sub Upload(filePath As String, folder As String, progress As Action(Of Integer), cancellationToken As CancellationToken)
        Using client = Connect()
            Dim path = ""
            For Each name In folder.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                path = If(path = "", name, path & "/" & name)
                If Not client.Exists(path) Then client.CreateDirectory(path)
            Next
            Dim remote = folder & "/" & IO.Path.GetFileName(filePath)
            Try
                Using source = File.OpenRead(filePath), target = client.Create(remote)
                    Copy(source, target, source.Length, progress, cancellationToken)
                End Using
            Catch ex As Exception
                If client.Exists(remote) Then client.DeleteFile(remote)
                If TypeOf ex Is OperationCanceledException Then Throw
                Throw New ApplicationException(My.Resources.ImpossibleDeTéléverserLeFichierVersLeCloud & vbNewLine & ex.Message, ex)
            End Try
        End Using
    End Sub

    Private Shared Sub Copy(source As Stream, target As Stream, length As Long, progress As Action(Of Integer), cancellationToken As CancellationToken)
        Dim buffer(65535) As Byte
        Dim copied As Long = 0
        Dim read = source.Read(buffer, 0, buffer.Length)
        While read > 0
            cancellationToken.ThrowIfCancellationRequested()
            target.Write(buffer, 0, read)
            copied += read
            progress?.Invoke(If(length = 0, 100, CInt(copied * 100 \ length)))
            read = source.Read(buffer, 0, buffer.Length)
        End While
    End Sub

End Class
End Namespace
