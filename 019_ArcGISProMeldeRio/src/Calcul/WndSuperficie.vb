Namespace Calcul
''' <summary>
''' Tool window of the interactive area display, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndSuperficie
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
