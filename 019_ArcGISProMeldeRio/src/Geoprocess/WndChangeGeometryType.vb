Namespace Geoprocess
''' <summary>
''' Tool window of the geometry type conversion, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndChangeGeometryType
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
