Namespace GPX
''' <summary>
''' Tool window of the GPX import, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndImportGpx
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
