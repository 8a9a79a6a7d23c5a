Namespace TroueeSuperposition
''' <summary>
''' Tool window of the gap layer extraction, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExtractGaps
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
