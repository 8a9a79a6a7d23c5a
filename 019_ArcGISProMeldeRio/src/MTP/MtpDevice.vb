' Wraps a portable device so its storage can be browsed as drives, and gives it a readable name
' taken from the Windows registry. The constructor keeps the device, works out its name from the
' device ID, and only then connects. GetDrives lists the device root non-recursively and wraps
' each root folder in an MtpDrive that carries this name.
Imports PortableDevices

Namespace MTP
    Public Class MtpDevice

        Private _portableDevice As PortableDevice
        Private _name As String

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Sub New(device As PortableDevice)
            _portableDevice = device
            _name = GetDeviceName(device)
            _portableDevice.Connect()
        End Sub

        Private Function GetDeviceName(device As PortableDevice) As String
            Try
                ' Device ID format: \\?\USB#VID_XXXX&PID_XXXX#XXXXXXXX&XXXXXXXX#{GUID}
                Dim deviceParts = device.DeviceId.Split("#"c)
                ' The ID must split into at least three '#' parts, or the name stays empty.
                If deviceParts.Length >= 3 Then
                    Dim fullPidVid = deviceParts(0)
                    ' Drops everything up to and including "?\". If that marker is absent, IndexOf
                    ' returns -1, so only the first character is dropped.
                    Dim vidPid = fullPidVid.Substring(fullPidVid.IndexOf("?\") + 2)
                    Dim serialNumber = deviceParts(1)
                    Dim length = deviceParts(2)

                    Dim deviceRegistryPath = $"SYSTEM\CurrentControlSet\Enum\{vidPid}\{serialNumber}\{length}"

                    Using deviceKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(deviceRegistryPath)
                    If deviceKey IsNot Nothing Then
                        ' FriendlyName is preferred; DeviceDesc is the fallback when it is
                        ' missing.
                        Dim friendlyName = deviceKey.GetValue("FriendlyName")
                        If friendlyName IsNot Nothing Then
                            Return friendlyName.ToString()
                        End If

                        Dim deviceDesc = deviceKey.GetValue("DeviceDesc")
                        If deviceDesc IsNot Nothing Then
                            Return deviceDesc.ToString()
                        End If
                    End If
                    End Using
                End If

                Return String.Empty
            Catch ex As Exception
                ' Any failure, such as a denied registry read or an odd ID, gives an empty name
                ' instead of stopping construction.
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Get the list of available drives (can be storage cards) on this device
        ''' </summary>
        Public Function GetDrives() As IEnumerable(Of MtpFolder)
            Dim portableDeviceFolder As PortableDeviceFolder = _portableDevice.GetContentsNonRecursive()
            ' Only root folders become drives, and root files are skipped. Because Select is
            ' deferred, each enumeration creates new MtpDrive objects.
            Return portableDeviceFolder.Files.OfType(Of PortableDeviceFolder)().Select(Function(portableDeviceFolder2) New MtpDrive(portableDeviceFolder2, _portableDevice, Name))
        End Function
    End Class
End Namespace
