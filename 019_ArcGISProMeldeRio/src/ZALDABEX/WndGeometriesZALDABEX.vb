Namespace ZALDABEX
''' <summary>
''' Tool window of the geometry checks, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndGeometriesZALDABEX
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
