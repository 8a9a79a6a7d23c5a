' Uploads a local file over FTP and then asks the portal to start basemap processing on it,
' running as a processing task whose progress and cancellation come from the inherited
' TaskProgress.
Imports ArcGISPro_MeldeRio.VALVOBEX.Portail
Imports ArcGISPro_MeldeRio.Processing
Imports LanviNia

Namespace PortailVALVOBEX
    Public Class UploadTilesTask
        Inherits ProcessingTask

        Public ReadOnly Property FilePath As String

        Public ReadOnly Property FileType As FTPManager.FileType

        Public ReadOnly Property PWD As String

        Public Sub New(filePath As String, fileType As FTPManager.FileType, pwd As String, callerWindow As Windows.Window)
            MyBase.New(callerWindow, False)
            Me.FilePath = filePath
            Me.FileType = fileType
            Me.PWD = pwd

        End Sub

        Protected Overrides ReadOnly Property TaskDisplayName As String
            Get
                Return My.Resources.TéléversementDuFichierVersLeCloud
            End Get
        End Property

        Protected Overrides Sub Validate()

        End Sub

        Protected Overrides Sub CleanUpAfterException()

        End Sub

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            ' The token is fetched before the upload, so if this call fails, nothing is uploaded.
            Dim token As String = Await PortailVALVOBEXManager.GetAccessToken()
            ' The cancellation token is passed into the upload, and each step the upload reports
            ' is forwarded to TaskProgress.
            Await FTPManager.ExportMapToFTP(FilePath, FileType, PWD, TaskProgress.CancellationTokenSource.Token, Sub(i) TaskProgress.SetStep(i))
            ' Only the file name is sent, not the full path, together with the category and sector
            ' IDs read from WndPortailVALVOBEXConfiguration.
            Await PortailVALVOBEXManager.StartBasemapProcessing(token, IO.Path.GetFileName(FilePath), WndPortailVALVOBEXConfiguration.CategoryID, WndPortailVALVOBEXConfiguration.SectorID)
        End Function

    End Class
End Namespace
