Namespace Garmin
''' <summary>
''' Tool window of the transfer of IMG maps to a GPS, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndTransferImg
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
