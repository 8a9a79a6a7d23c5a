Namespace WMS
''' <summary>
''' Tool window of the extraction of canopy height, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExtractCanopy
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
