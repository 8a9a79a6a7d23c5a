Namespace Geoprocess
''' <summary>
''' Tool window of the transfer of features, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndTransferFeatures
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
