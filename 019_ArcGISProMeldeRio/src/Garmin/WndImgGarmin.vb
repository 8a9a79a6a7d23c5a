Namespace Garmin
''' <summary>
''' Tool window of the Garmin IMG map creation, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndImgGarmin
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
