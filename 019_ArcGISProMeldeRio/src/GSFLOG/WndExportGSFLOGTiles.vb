Namespace GSFLOG
''' <summary>
''' Tool window of the image tile basemap creation, opened from its gallery. Its controls and the job they start are
''' not written yet.
''' </summary>
Public Class WndExportGSFLOGTiles
    Inherits CustomProWindow

    Public ReadOnly Property FileType As PortailVALVOBEX.FTPManager.FileType

    Public Sub New(fileType As PortailVALVOBEX.FTPManager.FileType)
        Me.FileType = fileType
    End Sub
End Class
End Namespace
