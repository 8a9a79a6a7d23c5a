Namespace GSFNAV.Windows
''' <summary>
''' Tool window of the export of the Windows handheld map, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExportGSFNAVWindows
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
