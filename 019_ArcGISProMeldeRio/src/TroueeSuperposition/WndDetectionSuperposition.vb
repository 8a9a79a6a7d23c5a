Namespace TroueeSuperposition
''' <summary>
''' Tool window of the overlap detection, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndDetectionSuperposition
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
