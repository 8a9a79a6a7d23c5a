Namespace Geoprocess
''' <summary>
''' Tool window of the ZM to 2D conversion, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndConversionZM
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
