Namespace DALNOREL.GPS
''' <summary>
''' Tool window of the import of machine tracks, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndImportGPS
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
