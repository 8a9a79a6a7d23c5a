Namespace PortailVALVOBEX
''' <summary>
''' Tool window of the management of the portal's basemaps, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndManagePortailVALVOBEXBasemaps
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
