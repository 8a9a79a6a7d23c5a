Imports ArcGISPro_MeldeRio.MTP

Namespace GSFNAV.Android
''' <summary>
''' Sends raster tiles to the device's maps folder; ListOfFiles gives where they are on the device
''' (folder and name).
''' </summary>
Public Class AndroidTilesTransferTask
    Inherits AndroidMtpTransferTask

    Private ReadOnly _files As List(Of String)

    Public Sub New(mtpDrive As MtpDrive, files As IEnumerable(Of String), callerWindow As System.Windows.Window)
        MyBase.New(mtpDrive, GSFMAPS_FOLDER_NAME, files, callerWindow)
        _files = files.ToList()
    End Sub

    Public ReadOnly Property ListOfFiles As List(Of String)
        Get
            Return _files.Select(Function(f) GSFMAPS_FOLDER_NAME & "/" & IO.Path.GetFileName(f)).ToList()
        End Get
    End Property
End Class
End Namespace
