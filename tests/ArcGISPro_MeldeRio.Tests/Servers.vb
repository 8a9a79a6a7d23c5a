Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PortailVALVOBEX
Imports ServiceWMS

''' <summary>
''' The servers the add-in calls, on this machine: the portal's local replacement (stubs/PortailVALVOBEX)
''' and its file server, Debian's OpenSSH server (its sftp subsystem, as the user running, signed in
''' with a key made here, started in a folder of its own). Both are started once, on free ports,
''' and the add-in's settings pointed at them; the file server is stopped when the tests end. The LIDAR
''' WMS service's local replacement (stubs/ServiceWMS) is started the same way.
''' </summary>
Friend Module Servers

    Private _portal As LocalPortal
    Private _sshd As Process

    ''' <summary>The file server's start folder (where each client's folder is).</summary>
    Public ReadOnly Property FilesRoot As String

    Public ReadOnly Property AddInSettings As Global.System.Configuration.ApplicationSettingsBase
        Get
            Return CType(GetType(ArcGISPro_MeldeRio.MapLayerManager).Assembly.GetType("ArcGISPro_MeldeRio.My.MySettings").GetProperty("Default").GetValue(Nothing), Global.System.Configuration.ApplicationSettingsBase)
        End Get
    End Property

    ''' <summary>The portal (started with its file server when first asked for), with one client "Forêts Nord" (folder "foretsnord") and its user.</summary>
    Public Function Portal() As LocalPortal
        If _portal IsNot Nothing Then Return _portal
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "meldeRio_sftp_" & Guid.NewGuid().ToString("N"))).FullName
        _FilesRoot = Directory.CreateDirectory(Path.Combine(folder, "files")).FullName
        Run("ssh-keygen", $"-q -t ed25519 -N """" -f ""{folder}/host_key""")
        Run("ssh-keygen", $"-q -t rsa -b 2048 -m PEM -N """" -f ""{folder}/client_key""")
        File.Copy(Path.Combine(folder, "client_key.pub"), Path.Combine(folder, "authorized_keys"))
        Dim sftpPort = FreePort()
        File.WriteAllLines(Path.Combine(folder, "sshd_config"), {
            $"Port {sftpPort}", "ListenAddress 127.0.0.1", $"HostKey {folder}/host_key", $"PidFile {folder}/sshd.pid",
            $"AuthorizedKeysFile {folder}/authorized_keys", "PasswordAuthentication no", "KbdInteractiveAuthentication no",
            "PubkeyAuthentication yes", "PermitRootLogin prohibit-password", "StrictModes no", "UsePAM no",
            "Subsystem sftp internal-sftp", $"ForceCommand internal-sftp -d {_FilesRoot}"})
        ' sshd run by root wants its privilege separation folder.
        If Environment.UserName = "root" Then Directory.CreateDirectory("/run/sshd")
        ' sshd lives as long as this test process (a shell stops it when the process is gone) and logs into sshd.log.
        Dim tests = Process.GetCurrentProcess().Id
        Dim command = $"/usr/sbin/sshd -D -e -f '{folder}/sshd_config' 2>'{folder}/sshd.log' & s=$!; while kill -0 {tests} 2>/dev/null && kill -0 $s 2>/dev/null; do sleep 1; done; kill $s"
        _sshd = Process.Start(New ProcessStartInfo("/bin/sh") With {.UseShellExecute = False, .Arguments = "-c """ & command & """"})
        Dim waited = Stopwatch.StartNew()
        While Not Listening(sftpPort)
            If _sshd.HasExited OrElse waited.Elapsed > TimeSpan.FromSeconds(10) Then Throw New InvalidOperationException("sshd did not start: " & File.ReadAllText(Path.Combine(folder, "sshd.log")))
            Threading.Thread.Sleep(50)
        End While
        AddInSettings("FTPHost") = "127.0.0.1"
        AddInSettings("FTPPort") = sftpPort
        AddInSettings("FTPUser") = ""
        AddInSettings("FTPKeyFile") = Path.Combine(folder, "client_key")

        Dim address = $"http://localhost:{FreePort()}"
        AddInSettings("portailVALVOBEXAddress") = address
        AddInSettings("isPortailDev") = False
        _portal = New LocalPortal(address & "/") With {.FilesRoot = _FilesRoot}
        Dim client As New PortalClient With {.ID = "7", .Name = "Forêts Nord", .PwdContent = "foretsnord"}
        _portal.Clients.Add(client)
        _portal.Users.Add(New PortalUser With {.Email = "technicien@foretsnord.example", .Password = "motdepasse", .ClientID = "7"})
        SignIn("technicien@foretsnord.example", "motdepasse")
        Return _portal
    End Function

    Private _wms As LocalWms

    ''' <summary>The WMS service (started when first asked for), the add-in's WMSAddress pointed at it.</summary>
    Public Function Wms() As LocalWms
        If _wms Is Nothing Then
            Dim address = $"http://localhost:{FreePort()}"
            _wms = New LocalWms(address & "/")
            AddInSettings("WMSAddress") = address & "/wms"
        End If
        Return _wms
    End Function

    ''' <summary>The portal account of the add-in's settings (its password kept encrypted, as the settings window keeps it).</summary>
    Public Sub SignIn(user As String, password As String)
        AddInSettings("portailVALVOBEXUsername") = user
        AddInSettings("portailVALVOBEXPassword") = ArcGISPro_MeldeRio.Encryption.AesEncryption.EncryptString(password)
    End Sub

    Public Function Client() As PortalClient
        Return Portal().Clients.Single(Function(c) c.ID = "7")
    End Function

    Private Sub Run(program As String, arguments As String)
        Using p = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    Private Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Function Listening(port As Integer) As Boolean
        Try
            Using connection As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

End Module
