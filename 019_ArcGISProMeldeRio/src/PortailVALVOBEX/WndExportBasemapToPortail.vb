Namespace PortailVALVOBEX
''' <summary>
''' Tool window of the basemap export to the portal, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExportBasemapToPortail
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
