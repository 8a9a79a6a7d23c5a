Imports PortableDevices

Namespace MTP
    ''' <summary>
    ''' A file on a device storage, downloaded on demand.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class MtpFile

        Private ReadOnly _portableDevice As PortableDevice
        Private ReadOnly _portableDeviceFile As PortableDeviceFile

        Public ReadOnly Property Name As String
            Get
                Return _portableDeviceFile.Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "File" & ": " & Name
        End Function

        Public Sub New(portableDeviceFile As PortableDeviceFile, portableDevice As PortableDevice)
            _portableDeviceFile = portableDeviceFile
            _portableDevice = portableDevice
        End Sub

        Public Sub Download(localFilePath As String)
            IO.File.WriteAllBytes(localFilePath, _portableDevice.DownloadFileToStream(_portableDeviceFile))
        End Sub
    End Class

    ''' <summary>
    ''' The storages (drives) of the connected devices.
    ''' </summary>
    Public NotInheritable Class MTP

        Private Sub New()
        End Sub

        Public Shared Function GetListOfDrives() As Task(Of List(Of MtpDrive))
            Return Task.Run(Function()
                                Dim devices As New PortableDeviceCollection()
                                devices.Refresh()
                                Return devices.SelectMany(Function(device) New MtpDevice(device).GetDrives()).OfType(Of MtpDrive)().ToList()
                            End Function)
        End Function
    End Class
End Namespace
