' Copies a set of local files into a named folder on an MTP device, as a processing task with
' progress status. Validate checks that the device is given, the file list is non-empty and each
' file exists. It then finds or creates the target folder and rejects any name already present
' there. ExecuteProcessAsync uploads into the folder that Validate resolved, so Validate must run
' first. Initialize releases the optional earlier task before work starts.
Imports ArcGISPro_MeldeRio.MTP
Imports ArcGISPro_MeldeRio.Processing

Namespace GSFNAV.Android
Public Class AndroidMtpTransferTask
    Inherits ProcessingTask

    Public Const GSFMAPS_FOLDER_NAME As String = "ValvobexMaps"
    Public Const GSFEXPORT_FOLDER_NAME As String = "ValvobexExport"

    Private ReadOnly _mtpDrive As MtpDrive
    Private ReadOnly _mtpFolderName As String
    Private _mtpFolder As MtpFolder
    Private _previousTask As ProcessingTask
    Private ReadOnly _files As List(Of String)

    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return My.Resources.TransfertMTP
        End Get
    End Property

    Public Sub New(mtpDrive As MtpDrive, mtpFolderName As String, files As IEnumerable(Of String), callerWindow As System.Windows.Window, Optional previousTask As ProcessingTask = Nothing)
        MyBase.New(callerWindow, False)
        _mtpDrive = mtpDrive
        _mtpFolderName = mtpFolderName
        _files = files.ToList()
        _previousTask = previousTask
    End Sub

    Protected Overrides Sub Validate()
        If _mtpDrive Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLappareilMTPPourLeRésultat)
        If _files Is Nothing OrElse _files.Count = 0 Then Throw New ApplicationException(My.Resources.AucunFichierPourLeTransfertMTP)
        For Each f In _files
            If Not IO.File.Exists(f) Then Throw New ApplicationException(String.Format(My.Resources.ImpossibleDeTrouverLeFichier0DansLeDossier1, IO.Path.GetFileName(f), IO.Path.GetFullPath(f)))
        Next

        ' The resolved folder is kept in a field because ExecuteProcessAsync uploads into it
        ' without looking it up again.
        _mtpFolder = _mtpDrive.GetFolder(_mtpFolderName)
        If _mtpFolder Is Nothing Then
            'Let's try to create a folder
            Try
                ' A creation error is swallowed here, and the null check below reports it as a
                ' folder that cannot be found.
                _mtpFolder = _mtpDrive.CreateFolder(_mtpFolderName)
            Catch ex As Exception
                'Fall through and evaluate the _mtpFolder
            End Try
        End If
        If _mtpFolder Is Nothing Then Throw New ApplicationException(String.Format(My.Resources.ImpossibleDeTrouverLeRépertoire0SurLAppareil, _mtpFolderName))

        For Each f In _files
            Dim fileName = IO.Path.GetFileName(f)
            ' Names are compared after ToLower, so "Map.MMPK" and "map.mmpk" count as the same
            ' file, and the whole task fails before any upload.
            If _mtpFolder.GetFiles().Any(Function(mtpFile As MtpFile) mtpFile.Name.ToLower() = fileName.ToLower()) Then Throw New ApplicationException(String.Format(My.Resources.UnFichierDuMêmeNomExisteDéjàSurLAppareil0, fileName))
        Next
    End Sub

    Protected Overrides Function ExecuteProcessAsync() As Task
        Try
            For Each f In _files
                TaskProgress.Status = String.Format(My.Resources.TransfertDuFichier0, IO.Path.GetFileName(f))
                TaskProgress.SetIndeterminate()
                ' Files upload one after another with no awaiting, so the task returned below is
                ' already complete.
                _mtpFolder.UploadFile(f)
            Next
        Catch ex As Exception
            ' A failure on any file, even after earlier ones were copied, becomes this single
            ' error, and nothing here removes files that were already copied.
            Throw New ApplicationException(My.Resources.ErreurLorsDuTransfertMTPVeuillezRedémarrerLAppareilAndroidEtEssayerÀNouveau)
        End Try

        Return Task.FromResult(Of Object)(Nothing)
    End Function

    Protected Overrides Sub CleanUpAfterException()
    End Sub

    Protected Overrides Async Function Initialize() As Task
        Await MyBase.Initialize()
        ' Clearing the reference before the forced collection and finalizer wait lets objects
        ' reachable only through the previous task be reclaimed.
        _previousTask = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Await Task.Delay(1)
    End Function
End Class
End Namespace
