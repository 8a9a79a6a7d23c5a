Namespace Sondage
''' <summary>
''' Tool window of the creation of sample plots, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndCreationPlacettes
    Inherits CustomProWindow

    Public Sub New()
    End Sub
End Class
End Namespace
