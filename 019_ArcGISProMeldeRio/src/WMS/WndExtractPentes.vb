Namespace WMS
''' <summary>
''' Tool window of the extraction of steep slopes, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExtractPentes
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
