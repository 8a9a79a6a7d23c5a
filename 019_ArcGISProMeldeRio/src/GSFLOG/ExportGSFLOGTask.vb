' Builds a ".basemap" file from map layers and, unless running local-only, publishes it to the
' portal. When publishing, it first rejects a name already used by a portal basemap. It then
' exports the layers to a GeoPackage in a unique temp folder and converts that into an MBTiles
' file through a vector tile task. Next it writes alert, name, bounds, center and date rows into
' the MBTiles metadata table and moves the file to the output path. Child tasks share this task's
' cancellation source, and their progress is forwarded into this task's bar. The temp folder path
' is kept in a field so both the success path and exception cleanup can delete it.
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Encryption
Imports ArcGISPro_MeldeRio.FieldBasemap
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.MVT
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports ArcGISPro_MeldeRio.Processing.TaskProgress
Imports ArcGISPro_MeldeRio.SQLite
Imports Newtonsoft.Json
Imports System.IO

Namespace GSFLOG
Public Class ExportGSFLOGTask
    Inherits Processing.ProcessingTask


    Private ReadOnly _outputName As String
    Private ReadOnly _outputPath As String
    ''' <summary>
    ''' Reassigned in the constructor when only selected features are exported, so it can end up
    ''' empty.
    ''' </summary>
    Private ReadOnly _layersToTransfer As List(Of AndroidLayer)
    Private ReadOnly _useSelection As Boolean
    Private ReadOnly _fieldBasemapSettings As FieldBasemapManager.FieldBasemapSettings
    Private ReadOnly _overrideUsername As String
    Private ReadOnly _overridePwd As String
    Private ReadOnly _map As Map
    Private ReadOnly _localOnly As Boolean
    ''' <summary>
    ''' Passed to the vector tile task, so it must be set before the task executes.
    ''' </summary>
    Public Property UseHighPrecision As Boolean = False
    ''' <summary>
    ''' Nothing until execution starts, which lets DeleteTempFolder skip cleanup when the failure
    ''' happens earlier.
    ''' </summary>
    Private _tempFolder As String


    Protected Overrides ReadOnly Property TaskDisplayName As String
        Get
            Return CallerWindow.Title
        End Get
    End Property


    Public Sub New(outputName As String, outputPath As String, layersToTransfer As List(Of AndroidLayer), fieldBasemapSettings As FieldBasemapManager.FieldBasemapSettings, useSelection As Boolean, callerWindow As Windows.Window, map As Map, localOnly As Boolean, Optional username As String = "", Optional pwd As String = "")

        MyBase.New(callerWindow, False)
        _outputName = outputName
        _outputPath = outputPath
        _layersToTransfer = layersToTransfer
        _useSelection = useSelection
        _fieldBasemapSettings = fieldBasemapSettings
        _overrideUsername = username
        _overridePwd = pwd
        _map = map
        _localOnly = localOnly
        ' Replaces the raw folder with the final file path. For example, folder "C:\out" and name
        ' "Roads.v2" give "C:\out\Roads.basemap", because ChangeExtension swaps the last
        ' extension.
        _outputPath = Path.ChangeExtension(Path.Combine(_outputPath, _outputName), ".basemap")

        If _useSelection Then
            ' Drops layers with no selected features. If none remain, the extent loop yields
            ' Nothing and no bounds or center rows are written.
            _layersToTransfer = _layersToTransfer.Where(Function(x) x.SelectedFeatureCount > 0).ToList
        End If
        TaskProgress.IsMultiProgress = False

    End Sub

    ''' <summary>
    ''' Checks only local files and folders; the portal name clash is checked later in
    ''' ExecuteProcessAsync.
    ''' </summary>
    Protected Overrides Sub Validate()
        If File.Exists(_outputPath) Then
            Throw New ApplicationException(My.Resources.UnFondDeCarteDuMêmeNomExisteDéjàDansLEmplacementDesCopiesLocales & vbCrLf & _outputPath)
        End If
        If _fieldBasemapSettings IsNot Nothing Then
            If _fieldBasemapSettings.KeepLocalCopy Then
                If String.IsNullOrEmpty(_fieldBasemapSettings.LocalCopyPath) Then
                    Throw New ApplicationException(My.Resources.VousDevezSpécifierLEmplacementÀUtiliserPourLesCopiesLocales)
                End If
                If Not Directory.Exists(_fieldBasemapSettings.LocalCopyPath) Then
                    Throw New ApplicationException(My.Resources.ImpossibleDeTrouverLEmplacementSpécifiéPourLesCopiesLocales & vbCrLf & _fieldBasemapSettings.LocalCopyPath)
                End If
                ' Only the file name of the output is reused, so the local copy folder is tested
                ' for the same "name.basemap".
                If File.Exists(Path.Combine(_fieldBasemapSettings.LocalCopyPath, Path.GetFileName(_outputPath))) Then
                    Throw New ApplicationException(My.Resources.UnFondDeCarteDuMêmeNomExisteDéjàDansLEmplacementDesCopiesLocales & vbCrLf & Path.Combine(_fieldBasemapSettings.LocalCopyPath, Path.GetFileName(_outputPath)))
                End If
            End If
        End If


    End Sub


    Protected Overrides Sub CleanUpAfterException()
        DeleteTempFolder()
    End Sub

    ''' <summary>
    ''' Deletes recursively. An IOException is swallowed so that cleanup does not replace the
    ''' exception being handled; other exception types still propagate.
    ''' </summary>
    Private Sub DeleteTempFolder()
        If _tempFolder IsNot Nothing AndAlso Directory.Exists(_tempFolder) Then
            Try
                Directory.Delete(_tempFolder, True)
            Catch ex As IOException
            End Try
        End If
    End Sub

    Protected Overrides Async Function ExecuteProcessAsync() As Task
        Dim tempFolder As String = FileHelper.File.CreateUniqueTempFolder()
        ' Stored before any other step so a failure anywhere later still leaves a path for
        ' CleanUpAfterException.
        _tempFolder = tempFolder
        Dim gpkgPath As String = IO.Path.Combine(tempFolder, "temp.gpkg")
        Dim token As String = Nothing
        Dim UserName As String = Nothing

        If Not _localOnly Then

            ' A non-empty override username replaces the saved credentials, with the password
            ' encrypted, before the token is requested.
            If _overrideUsername <> "" Then
                My.Settings.portailVALVOBEXUsername = _overrideUsername
                My.Settings.portailVALVOBEXPassword = AesEncryption.EncryptString(_overridePwd)
            End If
            token = Await PortailVALVOBEXManager.GetAccessToken
            UserName = Await PortailVALVOBEXManager.GetPWD(token)

            Dim bmaps As List(Of PortailVALVOBEXManager.Basemap) = Await PortailVALVOBEXManager.GetBasemaps(token)
            ' Compares case-insensitively against names of basemaps not in Error status. An
            ' existing "ROADS" therefore blocks "Roads", while a failed basemap's name can be
            ' reused.
            If bmaps.Where(Function(x) x.status <> PortailVALVOBEXManager.BasemapStatus.Error).Select(Function(x) x.name).ToList.Any(AddressOf IsSameNameAsOutput) Then
                Throw New ApplicationException(My.Resources.UnFondDeCarteDuMêmeNomExisteDéjà)
            End If
        End If
        ' ----------------- EXPORT GEOPACKAGE ----------------
        Dim geopackageTask As New ExportGeopackageTask(gpkgPath, _layersToTransfer, _useSelection, _map, CallerWindow)
        Dim geopTaskProgress As New Progress(Of TaskInfo)
        AddHandler geopTaskProgress.ProgressChanged, AddressOf GeopackageProgressChanged
        ' Sharing the cancellation source means cancelling this task also stops the GeoPackage
        ' export.
        geopackageTask.TaskProgress.UseExistingProgress(geopTaskProgress, TaskProgress.CancellationTokenSource)

        Await geopackageTask.Execute()
        ' The GeoPackage handler drove the main step and substep, so both are reset before the
        ' next phase.
        TaskProgress.ResetStep()
        TaskProgress.ResetSubStep()


        ' ------------------ OPTIMIZE GEOMETRIES ------------------
        TaskProgress.Status = My.Resources.OptimisationDesGéométries
        TaskProgress.SetIndeterminate()

        Dim mbTilePath As String = Path.Combine(tempFolder, "temp.mbtiles")

        ' Generate MVTs
        TaskProgress.MaxNumberOfSubSteps = 100
        TaskProgress.ResetSubStep()
        Dim mvtTask As New GenerateMVTTask(gpkgPath, mbTilePath, UseHighPrecision, CallerWindow)
        ' Vector tile progress drives only the substep, on a scale of 100.
        Dim mvtTaskProgress = New Progress(Of TaskInfo)(AddressOf MvtProgressChanged)
        mvtTask.TaskProgress.UseExistingProgress(mvtTaskProgress, TaskProgress.CancellationTokenSource)
        Await mvtTask.Execute()

        If _fieldBasemapSettings IsNot Nothing Then
            ' Keeps only alerts whose LayerName exactly matches a transferred layer's Name. The
            ' alerts are stored as one JSON row, and only when at least one remains.
            Dim alerts As List(Of FieldBasemapManager.Alert) = _fieldBasemapSettings.Alerts.Where(AddressOf IsAlertOfTransferredLayer).ToList
            If alerts.Any Then
                Dim values As New Dictionary(Of String, Object) From {
                {"@name", "alerts"},
                {"@value", JsonConvert.SerializeObject(alerts)}
            }
                Await SQLiteEditor.ExecuteCommandAsync("INSERT INTO metadata (name, value) VALUES (@name, @value)", values, mbTilePath)
            End If
        End If

        ' These rows are applied with UPDATE, so they take effect only if the tile task already
        ' created rows with these names; a missing row is left unchanged.
        Dim metadataValues As New List(Of Dictionary(Of String, Object))
        metadataValues.Add(New Dictionary(Of String, Object) From {
                     {"@name", "name"},
                     {"@value", _outputName}
                 })


        Dim rectangle As Envelope = Nothing
        ' Uses each feature class's full extent, not the selection's extent, even when only
        ' selected features are exported.
        For Each layer As FeatureLayer In _layersToTransfer.Select(Function(x) x.FeatureLayer)
            Dim layerExtent = layer.GetFeatureClass.GetExtent()
            If rectangle Is Nothing Then
                rectangle = layerExtent
            Else
                rectangle = rectangle.Union(layerExtent)
            End If
        Next

        If rectangle IsNot Nothing Then
        ' Projected to WGS84 so bounds and center are longitude and latitude. The invariant
        ' culture keeps "." as the decimal mark, so "5.9,45.8,10.5,47.8" stays a four-value list
        ' instead of mixing commas.
        rectangle = GeometryEngine.Instance.Project(rectangle, SpatialReferences.WGS84)

        metadataValues.Add(New Dictionary(Of String, Object) From {
               {"@name", "bounds"},
               {"@value", String.Join(",", {rectangle.XMin, rectangle.YMin, rectangle.XMax, rectangle.YMax}.Select(Function(d) d.ToString(System.Globalization.CultureInfo.InvariantCulture)))
}
           })
        metadataValues.Add(New Dictionary(Of String, Object) From {
{"@name", "center"},
{"@value", String.Join(",", {rectangle.Center.X, rectangle.Center.Y}.Select(Function(d) d.ToString(System.Globalization.CultureInfo.InvariantCulture)))
}
})
        End If

        Await SQLiteEditor.ExecuteMultiCommandAsync("UPDATE metadata SET value=@value WHERE name=@name", metadataValues, mbTilePath)

        ' Formatted in UTC as "yyyy-MM-dd HH:mm:ss" with the invariant culture and inserted as a
        ' new row.
        Dim valuesdate As New Dictionary(Of String, Object) From {
            {"@name", "date"},
            {"@value", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}
        }
        Await SQLiteEditor.ExecuteCommandAsync("INSERT INTO metadata (name, value) VALUES (@name, @value)", valuesdate, mbTilePath)


        ' File.Move fails if the destination exists; Validate checked this before processing
        ' began.
        File.Move(mbTilePath, _outputPath)

        If Not _localOnly Then

            ' ------------------ UPLOAD TO FTP ------------------
            Await FTPManager.ExportBasemapToFTP(_outputPath, UserName, AddressOf UploadProgressChanged, TaskProgress.CancellationTokenSource?.Token)

            ' ------------------ CALL API ------------------
            Await PortailVALVOBEXManager.StartBasemapProcessing(token, Path.GetFileName(_outputPath), _fieldBasemapSettings?.CategoryID, _fieldBasemapSettings?.SectorID)
        End If
        ' Reached only on success; failures are cleaned up by CleanUpAfterException instead.
        DeleteTempFolder()

    End Function

    Private Function IsSameNameAsOutput(b As String) As Boolean
        Return b.ToLower = _outputName.ToLower
    End Function

    ''' <summary>
    ''' Maps the GeoPackage task's status and step onto this task's. A substep of 0 resets the
    ''' substep rather than setting it.
    ''' </summary>
    Private Sub GeopackageProgressChanged(sender As Object, taskInfo As TaskInfo)
        TaskProgress.Status = taskInfo.Status
        TaskProgress.SubStatus = taskInfo.SubStatus
        TaskProgress.SetStep(taskInfo.Progress)
        If taskInfo.SubProgress = 0 Then
            TaskProgress.ResetSubStep()
        Else
            TaskProgress.SetSubStep(taskInfo.SubProgress)
        End If
    End Sub

    ''' <summary>
    ''' The child's status becomes this task's SubStatus. The lock on TaskProgress.Progress
    ''' serialises these updates.
    ''' </summary>
    Private Sub MvtProgressChanged(taskInfo As TaskInfo)
        SyncLock TaskProgress.Progress
            TaskProgress.SubStatus = taskInfo.Status
            If taskInfo.Progress = 0 Then
                TaskProgress.ResetSubStep()
            Else
                TaskProgress.SetSubStep(taskInfo.Progress)
            End If
        End SyncLock
    End Sub

    Private Function IsAlertOfTransferredLayer(a As FieldBasemapManager.Alert) As Boolean
        ' Exact, case-sensitive name match, unlike the portal name check.
        Return _layersToTransfer.Any(Function(l) l.Name = a.LayerName)
    End Function

    ''' <summary>
    ''' The integer reported by the FTP upload is applied directly as the main step.
    ''' </summary>
    Private Sub UploadProgressChanged(i As Integer)
        TaskProgress.SetStep(i)
    End Sub
End Class
End Namespace
