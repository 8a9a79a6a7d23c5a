Imports System.IO

Namespace Support

    ''' <summary>
    ''' Offline ("fallback") licence: a key saved in the licence folder, tied to this computer's name
    ''' and volume, and checked against the library's hidden value (ConfigValue).
    ''' </summary>
    Partial Friend Class LicenseChecker

        Private ReadOnly Property KeyFile As String
            Get
                ' The licence folder was passed as the third constructor argument.
                Return Path.Combine(productCode, LicenseFileName)
            End Get
        End Property

        Private Sub LoadComputerName()
            Try
                Dim size As Integer = 256
                Dim buffer As New String(ChrW(0), size)
                computerName = If(GetComputerNameA(buffer, size) <> 0, buffer.Substring(0, size), Environment.MachineName)
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                ' No kernel32 here: the same name from the runtime.
                computerName = Environment.MachineName
            End Try
        End Sub

        Private Sub LoadVolumeName()
            Dim serial, maxLength, flags As Integer
            Try
                ' Without a system folder (not Windows) the call takes the current drive.
                Dim root = If(String.IsNullOrEmpty(Environment.SystemDirectory), Nothing, Path.GetPathRoot(Environment.SystemDirectory))
                If GetVolumeInformationA(root, Nothing, 0, serial, maxLength, flags, Nothing, 0) <> 0 Then
                    volumeName = serial.ToString("X8")
                Else
                    volumeName = ""
                End If
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                volumeName = ""
            End Try
        End Sub

        Private Sub CheckLicense()
            counter += 1
            Dim key As String = GetKey()
            Dim expected As String = ConfigValue
            ' With no hidden value to check against, no key passes.
            licensed = Not String.IsNullOrEmpty(key) AndAlso Not String.IsNullOrEmpty(expected) AndAlso
                       String.Equals(key, expected, StringComparison.OrdinalIgnoreCase)
        End Sub

        Friend Function GetKey() As String
            If Not File.Exists(KeyFile) Then Return ""
            Return File.ReadAllText(KeyFile).Trim()
        End Function

        Friend Function IsValid() As Boolean
            Return licensed
        End Function

        Friend Function SaveKey(ByVal key As String) As Boolean
            File.WriteAllText(KeyFile, key)
            CheckLicense()
            Return licensed
        End Function

    End Class

End Namespace
