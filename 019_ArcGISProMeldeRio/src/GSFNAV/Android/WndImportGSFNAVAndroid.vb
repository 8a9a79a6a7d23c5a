Namespace GSFNAV.Android
''' <summary>
''' Tool window of the import of handheld (Android) layers, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndImportGSFNAVAndroid
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
