Namespace Calcul
''' <summary>
''' Tool window of the area, perimeter and length fields, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndCalculSupPerim
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
