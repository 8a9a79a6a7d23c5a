Namespace Geoprocess
''' <summary>
''' Tool window of the erasing of intersections, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndEraseIntersection
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
