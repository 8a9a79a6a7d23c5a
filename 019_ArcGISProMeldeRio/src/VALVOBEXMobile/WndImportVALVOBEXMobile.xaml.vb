' Lets the user choose mobile export files from one of three sources and import each checked file
' either into a new layer in a chosen workspace or into an existing feature layer of the active
' map. The sources are files on disk, the export folder of a drive listed by the MTP module, or
' cloud storage listed over SFTP after a portal token is obtained. The active map's feature layers
' load when the window loads and reload whenever the active map view changes, and each entry gets
' them to build its output choice. On OK, the input is checked and cloud files are downloaded to a
' temporary folder. One ImportVALVOBEXMobileTask is then built per selected entry, and all of them
' run together through ImportTask. Drive listing and drive scans share a list of cancellation
' sources, so starting a new one, or switching to files, cancels those still pending.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Controls
Imports ArcGISPro_MeldeRio.DALNOREL.GPS
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.BrowserDialogs
Imports ArcGISPro_MeldeRio.Processing
Imports Microsoft.Win32
Imports System.Threading
Imports C1.WPF.Core
Imports C1.WPF.FlexGrid
Imports ArcGISPro_MeldeRio.Exceptions
Imports ArcGISPro_MeldeRio.MTP
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports System.Linq
Imports ArcGISPro_MeldeRio.OutilsProTask
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGIS.Core.CIM
Imports C1.WPF.Core.CollectionView
Imports C1.WPF.DataGrid
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.GSFNAV

Namespace VALVOBEXMobile
Public Class WndImportVALVOBEXMobile : Inherits CustomProWindow : Implements INotifyPropertyChanged

    Public ReadOnly Property AppTheme As ApplicationTheme
        Get
            Return FrameworkApplication.ApplicationTheme
        End Get
    End Property

    ''' <summary>
    ''' Entries for the disk and drive sources; cloud entries live in CloudEntries. This collection
    ''' is only cleared and refilled, never replaced, so bindings stay attached to the same
    ''' instance.
    ''' </summary>
    Private ReadOnly _LayerEntries As New ObservableCollection(Of MobileFileEntry)
    Public ReadOnly Property LayerEntries As ObservableCollection(Of MobileFileEntry)
        Get
            Return _LayerEntries
        End Get
    End Property

    Private ReadOnly _listOfMtpDrives As New ObservableCollection(Of MTP.MtpDrive)
    Public ReadOnly Property ListOfMtpDrives As ObservableCollection(Of MTP.MtpDrive)
        Get
            Return _listOfMtpDrives
        End Get
    End Property

    Private _selectedMtpDrive As MTP.MtpDrive

    ''' <summary>
    ''' Setting this, including to Nothing, at once rescans the drive and rebuilds LayerEntries.
    ''' </summary>
    Public Property SelectedMtpDrive As MTP.MtpDrive
        Get
            Return _selectedMtpDrive
        End Get
        Set(ByVal value As MTP.MtpDrive)
            Me._selectedMtpDrive = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedMtpDrive"))
            UpdateLayerEntriesFromMtpDrive()
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until ReloadLayers runs with an active map view, so entries created before
    ''' that receive Nothing.
    ''' </summary>
    Private _ListOfLayers As List(Of ArcGIS.Desktop.Mapping.FeatureLayer)
    Private Property ListOfLayers As List(Of ArcGIS.Desktop.Mapping.FeatureLayer)
        Get
            Return _ListOfLayers
        End Get
        Set(ByVal value As List(Of ArcGIS.Desktop.Mapping.FeatureLayer))
            _ListOfLayers = value
        End Set
    End Property

    ''' <summary>
    ''' Collapsed when the cloud source is chosen and Visible for the file and drive sources.
    ''' </summary>
    Private _fileGridVis As Visibility
    Public Property FileGridVis As Visibility
        Get
            Return _fileGridVis
        End Get
        Set(ByVal value As Visibility)
            _fileGridVis = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileGridVis"))
        End Set
    End Property

    ''' <summary>
    ''' Restores the last source from settings: 0 means files, 1 means drive and 2 means cloud.
    ''' Cloud is disabled when no portal username is saved, and a saved cloud choice then falls back
    ''' to files. The Checked handlers for files and drive return early while the window is not
    ''' loaded, so restoring the choice here starts no scan.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        If String.IsNullOrEmpty(My.Settings.portailVALVOBEXUsername) Then radCloud.IsEnabled = False
        Select Case My.Settings.lastVALVOBEXMobileImportType
            Case 0
                radFichiers.IsChecked = True
            Case 1
                radMTP.IsChecked = True
            Case 2
                If String.IsNullOrEmpty(My.Settings.portailVALVOBEXUsername) Then radCloud.IsEnabled = False : radFichiers.IsChecked = True Else radCloud.IsChecked = True
        End Select

    End Sub

    ''' <summary>
    ''' Loads the layers once before subscribing, so later map view switches also refresh them.
    ''' </summary>
    Public Async Sub OnLoaded() Handles Me.Loaded
        Await ReloadLayers(Nothing)
        ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEvent.Subscribe(AddressOf ReloadLayers, False)
    End Sub

    ''' <summary>
    ''' Unsubscribes the same handler, so a closed window no longer reacts to map view changes.
    ''' </summary>
    Public Sub OnUnloaded() Handles Me.Unloaded
        ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEvent.Unsubscribe(AddressOf ReloadLayers)
    End Sub

    ''' <summary>
    ''' With no active map view the method returns before touching the list, so the previous layers
    ''' are kept. Otherwise it collects the layers inside QueuedTask.Run into a local list and only
    ''' then appends them to a new list.
    ''' </summary>
    Private Async Function ReloadLayers(e As ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEventArgs) As Task
        If MapView.Active Is Nothing Then Exit Function

        _ListOfLayers = New List(Of ArcGIS.Desktop.Mapping.FeatureLayer)
        Dim featureLayers As New List(Of ArcGIS.Desktop.Mapping.FeatureLayer)

        Await QueuedTask.Run(Async Function()
                                 Dim mapLayers = Await MapLayerManager.GetMapFeatureLayersAsync(ArcGIS.Core.CIM.esriGeometryType.esriGeometryAny, Nothing)
                                 For Each layer In mapLayers
                                     featureLayers.Add(layer)
                                 Next
                             End Function)

        _ListOfLayers.AddRange(featureLayers)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfLayers"))
    End Function

    ''' <summary>
    ''' Cancelling the dialog returns no paths and leaves the current entries in place. Any chosen
    ''' paths replace all entries, each wrapped as a DiskFile.
    ''' </summary>
    Private Sub btnSelectGeoVALVOBEX_Click(sender As Object, e As RoutedEventArgs)
        Dim ext As New List(Of String) From {".gsfmobile"}

        Dim result = BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.Resources.FichierVALVOBEXMobile, ext, My.Settings.lastImportVALVOBEXMobile, My.Resources.Resources.SélectionnerUnFichierVALVOBEXMobile, True)

        If result.Count = 0 Then
            Exit Sub
        Else
            _LayerEntries.Clear()
            For Each m In result
                AddLayerEntryFromFile(New DiskFile(m))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each entry's PropertyChanged keeps the header checkbox in sync. The handler is never
    ''' removed; the entries are simply cleared.
    ''' </summary>
    Private Sub AddLayerEntryFromFile(file As FileHelper.IFile)
        Dim l As New MobileFileEntry(file, ListOfLayers)
        AddHandler l.PropertyChanged, Sub() UpdateHeaderCheckBox()
        LayerEntries.Add(l)
    End Sub

    ''' <summary>
    ''' Only entries without a FileError count toward the three states. For example, with three
    ''' valid entries of which two are checked, neither All test passes and the header shows the
    ''' indeterminate state (Nothing). With no valid entries, All on an empty sequence is True, so
    ''' the header becomes checked.
    ''' </summary>
    Private Sub UpdateHeaderCheckBox()

        If LayerEntries.Where(Function(l) String.IsNullOrEmpty(l.FileError)).All(Function(gpxEntry) gpxEntry.IsChecked) Then
            chkHeader.IsChecked = True
        ElseIf LayerEntries.Where(Function(l) String.IsNullOrEmpty(l.FileError)).All(Function(gpxEntry) gpxEntry.IsChecked = False) Then
            chkHeader.IsChecked = False
        Else
            chkHeader.IsChecked = Nothing
        End If

    End Sub

    ''' <summary>
    ''' GetValueOrDefault turns the indeterminate state into False. Each assignment raises
    ''' PropertyChanged, which reruns UpdateHeaderCheckBox.
    ''' </summary>
    Private Sub chkHeader_Click(sender As Object, e As RoutedEventArgs) Handles chkHeader.Click
        Dim v As Boolean = chkHeader.IsChecked.GetValueOrDefault

        For Each g In LayerEntries.Where(Function(l) String.IsNullOrEmpty(l.FileError))
            g.IsChecked = v
        Next

    End Sub

    ''' <summary>
    ''' Failures are raised as ApplicationException, which btnOK_Click shows as a plain message. The
    ''' at-least-one-checked rule applies only to the list of the active source. Any entry in either
    ''' list, checked or not, whose output is a new layer requires txtPath to name an existing
    ''' folder.
    ''' </summary>
    Private Sub ValidateUI()

        If radCloud.IsChecked Then
            If Not CloudEntries.Any(Function(l) l.IsChecked) Then
                Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
            End If
        Else
            If Not LayerEntries.Any(Function(l) l.IsChecked) Then
                Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
            End If
        End If

        If LayerEntries.Any(Function(x) TypeOf x.ProcessingOutput Is ProcessingOutputNewLayer) OrElse CloudEntries.Any(Function(x) TypeOf x.ProcessingOutput Is ProcessingOutputNewLayer) Then
            If txtPath.Text = "" Then Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierLemplacementDuRésultat)
            If Not Directory.Exists(txtPath.Text) Then Throw New ApplicationException($"{My.Resources.Resources.ImpossibleDeTrouverLeDossierSuivant}{vbCrLf}{txtPath.Text}")
        End If

    End Sub

    ''' <summary>
    ''' The window is disabled for the whole run and re-enabled in Finally, whatever the outcome.
    ''' The validation flags are handed to ImportTask, which applies them before the tasks run.
    ''' </summary>
    Private Async Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Dim validation As New List(Of BaseTask.TaskValidation)
        validation.Add(BaseTask.TaskValidation.Selection)
        validation.Add(BaseTask.TaskValidation.InputLayersProjected)
        validation.Add(BaseTask.TaskValidation.InputLayersZM)
        validation.Add(BaseTask.TaskValidation.LayersEditable)

        Dim taskList As New List(Of Processing.ProcessingTask)
        Dim vm As ImportTask = Nothing

        Try
            Me.IsEnabled = False

            ValidateUI()

            Dim errDict As New Dictionary(Of String, Exception)
            Dim selectedEntries As List(Of MobileFileEntry)

            If radCloud.IsChecked Then
                ' The portal token is needed to fetch the password used for the SFTP download. The
                ' checked entries' remote paths are downloaded into a fresh temporary folder.
                Dim token = Await PortailVALVOBEXManager.GetAccessToken()
                Dim pass = Await PortailVALVOBEXManager.GetPWD(token)

                Dim tempFolder = FileHelper.File.CreateUniqueTempFolder

                Dim task As New CloudDownloadTask(pass, CloudEntries.Where(Function(c) c.IsChecked).Select(Function(c) c.FullPath).ToList, tempFolder, Me)
                Await task.Execute()

                ' Download errors are keyed by remote path and shown only after the import.
                ' Dictionary.Add throws if the same key appears twice.
                For Each downloadError In task.DownloadErrors
                    errDict.Add(downloadError.Key, downloadError.Value)
                Next

                selectedEntries = New List(Of MobileFileEntry)

                ' OutputPaths maps each remote path to its local copy. Single needs exactly one
                ' cloud entry with that FullPath; a failed download has no pair here, so it is
                ' left out of the import.
                For Each m In task.OutputPaths
                    Dim f = CloudEntries.Single(Function(c) c.FullPath = m.Key)
                    selectedEntries.Add(New MobileFileEntry(New DiskFile(m.Value), f))
                Next

            Else
                selectedEntries = LayerEntries.Where(Function(l) l.IsChecked).ToList
            End If

            For Each l As MobileFileEntry In selectedEntries
                Dim p As String = Await l.File.GetPath()

                Dim parameters As ImportAndroidTaskParameters

                ' The file and cloud sources both import from a local path, while the drive source
                ' also passes SelectedMtpDrive so the path is read from that drive.
                If radFichiers.IsChecked OrElse radCloud.IsChecked Then
                    parameters = New ImportAndroidTaskFileParameters(p, "", "", "")
                Else
                    parameters = New ImportAndroidTaskMtpParameters(p, SelectedMtpDrive, False, False, "")
                End If

                Dim task As ImportVALVOBEXMobileTask
                ' The entry's output choice picks the constructor: a new layer named by the entry
                ' in the txtPath workspace, or the chosen existing feature layer. Any other output
                ' type raises NotSupportedException.
                If TypeOf l.ProcessingOutput Is ProcessingOutputNewLayer Then
                    task = New ImportVALVOBEXMobileTask(parameters, CType(l.ProcessingOutput, ProcessingOutputNewLayer).LayerName, txtPath.Text, Me)
                ElseIf TypeOf l.ProcessingOutput Is ProcessingOutputExistingLayer Then
                    task = New ImportVALVOBEXMobileTask(parameters, CType(l.ProcessingOutput, ProcessingOutputExistingLayer).FeatureLayer, Me)
                Else
                    Throw New NotSupportedException
                End If

                taskList.Add(task)
            Next

            vm = New ImportTask(Me, Nothing, taskList, validation)

            Await vm.ExecuteAsync

            ' The download error list appears before the completion message, and the window closes
            ' only after a successful run.
            If errDict.Any Then
                Dim wnd As New WndImportErrors(errDict)
                wnd.Owner = Me
                wnd.ShowDialog()
            End If

            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.Resources.OpérationTerminée, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

            Me.Close()

        Catch ex As OperationCanceledException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.Resources.OpérationInterrompue, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As ApplicationException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Finally
            If vm IsNot Nothing Then vm.EndOperations()
            Me.IsEnabled = True
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' With no drive selected yet, the drive list is loaded, and selecting its first drive triggers
    ''' the scan through the SelectedMtpDrive setter. Otherwise the current drive is rescanned.
    ''' </summary>
    Private Sub radMTP_Checked(sender As Object, e As RoutedEventArgs) Handles radMTP.Checked
        If Not IsLoaded Then Exit Sub
        FileGridVis = Visibility.Visible
        If SelectedMtpDrive Is Nothing Then
            btnRefreshMtpDrives_Click(sender, e)
        Else
            UpdateLayerEntriesFromMtpDrive()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the pending drive work makes a listing that is still running discard its result
    ''' when it returns.
    ''' </summary>
    Private Sub radFichiers_Checked(sender As Object, e As RoutedEventArgs) Handles radFichiers.Checked
        If Not IsLoaded Then Exit Sub
        LayerEntries.Clear()
        FileGridVis = Visibility.Visible
        _cancellationTokenList.ForEach(Sub(token) token.Cancel())
    End Sub

    ''' <summary>
    ''' Cancels any listing or scan still in flight and registers its own source. After the await, a
    ''' cancelled listing, replaced by a newer refresh or by switching to files, drops its result.
    ''' Selecting the first sorted drive starts the scan; an empty list selects Nothing, which only
    ''' clears the entries. Errors go to the unexpected-exception window, and Finally always
    ''' restores the button and the progress bar.
    ''' </summary>
    Private Async Sub btnRefreshMtpDrives_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshMtpDrives.Click

        Me.btnRefreshMtpDrives.IsEnabled = False

        _cancellationTokenList.ForEach(Sub(token) token.Cancel())

        Dim t As New CancellationTokenSource
        _cancellationTokenList.Add(t)

        Try
            progressBarMtp.Visibility = Visibility.Visible

            Dim listOfDrives = Await MTP.MTP.GetListOfDrives()

            If t.IsCancellationRequested Then Exit Sub

            listOfDrives.Sort(New MtpDriveComparer)

            ListOfMtpDrives.Clear()
            For Each drive In listOfDrives
                ListOfMtpDrives.Add(drive)
            Next
            SelectedMtpDrive = ListOfMtpDrives.FirstOrDefault

        Catch ex As Exception
            WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            progressBarMtp.Visibility = Visibility.Hidden
            Me.btnRefreshMtpDrives.IsEnabled = True
            _cancellationTokenList.Remove(t)
        End Try

    End Sub

    ''' <summary>
    ''' Each listing or scan adds its own source and removes it in Finally; starting a new one
    ''' cancels every source still listed.
    ''' </summary>
    Private ReadOnly _cancellationTokenList As New List(Of CancellationTokenSource)

    ''' <summary>
    ''' The method contains no Await, so it runs to completion on the caller's thread. Entries are
    ''' cleared before the checks, so a missing drive or a drive without an export folder leaves the
    ''' list empty. Files are added sorted by name in descending order.
    ''' </summary>
    Private Async Sub UpdateLayerEntriesFromMtpDrive()

        _cancellationTokenList.ForEach(Sub(token) token.Cancel())

        Dim t As New CancellationTokenSource
        _cancellationTokenList.Add(t)

        Try
            progressBarMtp.Visibility = Visibility.Visible
            LayerEntries.Clear()

            If SelectedMtpDrive Is Nothing Then Exit Sub
            If t.IsCancellationRequested Then Exit Sub
            If SelectedMtpDrive.ValvobexExportFolder Is Nothing Then Exit Sub

            For Each f In SelectedMtpDrive.ValvobexExportFolder.GetFiles(".gsfmobile").OrderByDescending(Function(mtp) mtp.Name)
                AddLayerEntryFromFile(f)
            Next

        Finally
            progressBarMtp.Visibility = Visibility.Hidden
            _cancellationTokenList.Remove(t)
        End Try

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Whenever the selection is cleared while items exist, the first item is selected again, so
    ''' the combo never stays empty.
    ''' </summary>
    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim combo = CType(sender, ComboBox)
        If combo.SelectedIndex = -1 AndAlso combo.Items.Count > 0 Then combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A plain List raises no change events of its own, so the list is always replaced whole and
    ''' the setter notifies the binding.
    ''' </summary>
    Private _cloudEntries As New List(Of MobileFtpEntry)
    Public Property CloudEntries As List(Of MobileFtpEntry)
        Get
            Return _cloudEntries
        End Get
        Set
            _cloudEntries = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CloudEntries"))
        End Set
    End Property

    ''' <summary>
    ''' True while RefreshCloudEntries runs, so bound controls can show loading.
    ''' </summary>
    Private _isLoadingCloudEntries As Boolean
    Public Property IsLoadingCloudEntries As Boolean
        Get
            Return _isLoadingCloudEntries
        End Get
        Set
            _isLoadingCloudEntries = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLoadingCloudEntries)))
        End Set
    End Property

    ''' <summary>
    ''' Reacts only to IsChecked changes. The flag blocks re-entry while the handler itself is
    ''' running.
    ''' </summary>
    Private Sub OnFtpEntry_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName <> "IsChecked" Then Exit Sub
        If _suppressFtpEntryPropertyChanged Then Exit Sub
        Try
            _suppressFtpEntryPropertyChanged = True
            For Each item In dataGridCloud.SelectedItems.OfType(Of MobileFtpEntry)()
            Next
        Finally
            _suppressFtpEntryPropertyChanged = False
        End Try
    End Sub

    ''' <summary>
    ''' Saves 2 as the last source, hides the file grid and reloads the cloud listing.
    ''' </summary>
    Private Sub RadCloud_OnChecked(sender As Object, e As RoutedEventArgs)
        My.Settings.lastVALVOBEXMobileImportType = 2
        FileGridVis = Visibility.Collapsed
        RefreshCloudEntries()
    End Sub

    ''' <summary>
    ''' Acts only when the clicked checkbox belongs to a selected row. Every other selected entry
    ''' gets the opposite of the clicked box's IsChecked as it stands when the mouse event fires,
    ''' and the clicked entry itself is skipped.
    ''' </summary>
    Private Sub EventSetter_OnHandler(sender As Object, e As MouseButtonEventArgs)
        Dim activeCheckBox = DirectCast(sender, CheckBox)
        If Not dataGridCloud.SelectedItems.Contains(activeCheckBox.DataContext) Then
            Exit Sub
        End If
        ' Clicking on checkbox inverts all of the checkboxes in selection
        For Each item In dataGridCloud.SelectedItems.OfType(Of MobileFtpEntry)()
            If activeCheckBox.DataContext.Equals(item) Then
                Continue For
            End If
            item.IsChecked = Not CType(sender, CheckBox).IsChecked
        Next
    End Sub

    ''' <summary>
    ''' Lets the cloud grid take focus again once the output dropdown closes.
    ''' </summary>
    Private Sub CboOutput_OnDropDownClosed(sender As Object, e As EventArgs)
        dataGridCloud.Focusable = True
    End Sub

    ''' <summary>
    ''' Saves 0 so the file source is restored the next time the window opens.
    ''' </summary>
    Private Sub RadFichiers_OnChecked(sender As Object, e As RoutedEventArgs)
        My.Settings.lastVALVOBEXMobileImportType = 0
    End Sub

    ''' <summary>
    ''' Saves 1 so the drive source is restored the next time the window opens.
    ''' </summary>
    Private Sub RadMTP_OnChecked(sender As Object, e As RoutedEventArgs)
        My.Settings.lastVALVOBEXMobileImportType = 1
    End Sub

    ''' <summary>
    ''' ShowDialog returns a nullable result, so a cancelled or closed dialog leaves txtPath
    ''' unchanged. Only the first chosen item's path is used.
    ''' </summary>
    Private Sub btnSelectPath_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectPath.Click
        Dim oDialog = BrowserDialogs.BrowserDialogs.GetWorkspaceDialog(My.Resources.Resources.EspaceDeTravail, My.Resources.Resources.EmplacementDesNouvellesCouches)

        If oDialog.ShowDialog() Then
            txtPath.Text = oDialog.Items.FirstOrDefault.Path
        End If
    End Sub

    Private _suppressFtpEntryPropertyChanged As Boolean = False
    ''' <summary>
    ''' Keeps the cloud grid from taking focus while the output dropdown is open.
    ''' </summary>
    Private Async Sub CboOutput_OnDropDownOpened(sender As Object, e As EventArgs)
        dataGridCloud.Focusable = False
    End Sub

    ''' <summary>
    ''' Input is blocked and a wait cursor is shown until Finally. Handlers are detached from the
    ''' old entries before they are replaced. Files are listed per device by the device's email, and
    ''' a device returning Nothing is skipped. GetMobileEntry returning Nothing drops that file. The
    ''' new entries get the handler and are sorted newest first by log date. An ApplicationException
    ''' shows its own message and any other error shows a generic connection message; both leave an
    ''' empty list.
    ''' </summary>
    Private Async Sub RefreshCloudEntries()
        IsHitTestVisible = False
        Mouse.OverrideCursor = Cursors.Wait
        ' Reset checkbox handlers before loading new Cloud entries
        IsLoadingCloudEntries = True
        For Each item In CloudEntries
            RemoveHandler item.PropertyChanged, AddressOf OnFtpEntry_PropertyChanged
        Next
        Try
            Dim accessToken = Await PorTailVALVOBEXManager.GetAccessToken()
            Dim pwd = Await PorTailVALVOBEXManager.GetPWD(accessToken)

            Dim listOfDevices = Await PortailVALVOBEXManager.GetDevices(accessToken)
            Dim ftpDevices = New List(Of MobileFtpEntry)
            For Each device In listOfDevices
                Dim filesOnFtp As List(Of Renci.SshNet.Sftp.ISftpFile) =
                    Await FTPManager.GetVALVOBEXMobileFilesOnFTP(pwd, device.email)
                If filesOnFtp Is Nothing Then
                    Continue For
                End If
                Dim entries = filesOnFtp.Select(Function(f) MobileFtpEntry.GetMobileEntry(f.FullName, f.Length, f.LastWriteTime, ListOfLayers)) _
                    .Where(Function(e) e IsNot Nothing)
                ftpDevices.AddRange(entries)
            Next
            CloudEntries = ftpDevices
            For Each item In CloudEntries
                AddHandler item.PropertyChanged, AddressOf OnFtpEntry_PropertyChanged
            Next
            dataGridCloud.SortBy(cloudLogDateColumn, DataGridSortDirection.Descending)
        Catch ex As ApplicationException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            CloudEntries = New List(Of MobileFtpEntry)
        Catch ex As Exception
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.Resources.ImpossibleDeSeConnecterAuCloud, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            CloudEntries = New List(Of MobileFtpEntry)
        Finally
            IsLoadingCloudEntries = False
            IsHitTestVisible = True
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class
End Namespace
