Namespace MTP
''' <summary>Orders drives by name (device then storage), ignoring case.</summary>
Public Class MtpDriveComparer
    Implements IComparer(Of MtpDrive)

    Public Function Compare(x As MtpDrive, y As MtpDrive) As Integer Implements IComparer(Of MtpDrive).Compare
        Return String.Compare(x?.Name, y?.Name, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
