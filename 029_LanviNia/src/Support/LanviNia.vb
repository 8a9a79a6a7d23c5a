' Declares support types for a license check: an attribute that accepts and discards a string, a
' module exposing the application's default settings, and a partial LicenseChecker. The checker
' stores three constructor strings and starts unlicensed. It reads the computer name and a volume
' name through kernel32, then runs its license check. Callers read the results through read-only
' properties.
Namespace Support

    Friend Class AssemblyInfoAttribute : Inherits Attribute
        ''' <summary>
        ''' The constructor ignores its argument, so the attribute holds no value.
        ''' </summary>
        Public Sub New(ByVal str As String) : End Sub : End Class

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module SettingsModule

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                ' Returns the shared default instance, so every caller sees the same settings
                ' object.
                Return Global.My.MySettings.Default
            End Get
        End Property

    End Module

    Partial Friend Class LicenseChecker

        ''' <summary>
        ''' ANSI Win32 call: p0 is the buffer to fill, and p1 is its size, passed by reference so
        ''' the written length comes back.
        ''' </summary>
        Private Declare Function GetComputerNameA Lib "kernel32.dll" (ByVal p0 As String, ByRef p1 As Integer) As Integer

        Private ReadOnly apiKey As String, sharedKey As String, productCode As String
        Private ReadOnly manager As LanviNia.LicenseManager
        Const LicenseFileName As String = "License.txt"
        Dim licensed As Boolean
        Dim computerName, volumeName As String, counter As Integer

        Private ReadOnly Property ConfigValue As String
            Get
                Return StringLookup.cb(3545)
            End Get
        End Property

        Friend ReadOnly Property IsLicensed As Boolean
            Get
                Return licensed
            End Get
        End Property

        Friend ReadOnly Property GetComputerName As String
            Get
                Return computerName
            End Get
        End Property

        Friend ReadOnly Property GetVolumeName As String
            Get
                Return volumeName
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return counter
            End Get
        End Property

        Private Declare Function GetVolumeInformationA Lib "kernel32" (ByVal p0 As String, ByVal p1 As String, ByVal p2 As Integer, ByRef p3 As Integer, ByRef p4 As Integer, ByRef p5 As Integer, ByVal p6 As String, ByVal p7 As Integer) As Integer

        Friend Sub New(ByVal e As String, ByVal o As String, ByVal [as] As String)
            ' Constructor

            apiKey = e
            sharedKey = o
            productCode = [as]
            ' Starts false, so the checker reports unlicensed unless CheckLicense changes it.
            licensed = False

            ' Both identifiers are filled before CheckLicense is called.
            LoadComputerName()
            LoadVolumeName()
            CheckLicense()
        End Sub

    End Class

End Namespace
