Namespace PortailVALVOBEX
''' <summary>
''' Tool window of the portal account configuration, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndPortailVALVOBEXConfiguration
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
