Namespace Geoprocess
''' <summary>
''' Tool window of the centroid creation, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndCentroid
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
