' Drives an export of the map's Android layers to a navigation file, written either to a chosen
' path on disk or into a temporary folder and then copied to an MTP device. The window is its own
' data context, so the layer grid, the MTP drive combo and the header checkboxes bind to the
' collections and state kept here. On OK, Validate runs first, then the project is saved and
' copied to a temporary .aprx. An export task and an optional MTP transfer task are run as steps
' of one ExportToFileTask. Afterwards the original project is reopened from the path captured
' beforehand.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports System.IO
Imports ArcGIS.Desktop.Mapping.Events
Imports ArcGISPro_MeldeRio.Files
Imports ArcGISPro_MeldeRio.MTP
Imports ArcGISPro_MeldeRio.OutilsProTask.BaseTask
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Public Class WndExportAndroid
    Inherits WpfHelpers.LayerWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Path of the project that was open before the export; it is read before SaveAsAsync because
    ''' Project.Current.Path refers to the temporary copy afterwards, and the Finally block reopens
    ''' this path.
    ''' </summary>
    Dim currentAprxProject As String

    ''' <summary>
    ''' One token source per MTP refresh that is still running; a new refresh cancels every entry so
    ''' only the latest result fills the combo, and each call removes its own entry when it ends.
    ''' </summary>
    Private _cancellationTokenList As New List(Of System.Threading.CancellationTokenSource)

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Backing list of layers shown in the grid; it is refilled in place by ReloadAndroidLayers so
    ''' the binding keeps the same instance.
    ''' </summary>
    Private _listOfLayers As New ObservableCollection(Of GSFNAV.Android.AndroidLayer)
    Public ReadOnly Property ListOfLayers As ObservableCollection(Of GSFNAV.Android.AndroidLayer)
        Get
            Return _listOfLayers
        End Get
    End Property

    ''' <summary>
    ''' Exposed for binding so the XAML can follow the current Pro application theme.
    ''' </summary>
    Public ReadOnly Property AppTheme As ApplicationTheme
        Get
            Return ArcGIS.Desktop.Framework.FrameworkApplication.ApplicationTheme
        End Get
    End Property

    Private _listOfMtpDrives As New ObservableCollection(Of MTP.MtpDrive)
    Public ReadOnly Property ListOfMtpDrives As ObservableCollection(Of MTP.MtpDrive)
        Get
            Return _listOfMtpDrives
        End Get
    End Property

    Public Sub New()

        InitializeComponent()

        ' Binding paths in the XAML such as ListOfLayers and ListOfMtpDrives resolve against this
        ' window.
        Me.DataContext = Me

    End Sub

    Private Sub RadMTP_Checked(sender As Object, e As RoutedEventArgs) Handles radMTP.Checked
        ' Checked can fire while the XAML is still loading, before cboMtpDrives exists; the
        ' handler reposts itself at Background priority and retries until IsLoaded is true.
        If Not Me.IsLoaded Then
            ' Avoid because combo not initialised
            Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                    Sub()
                        RadMTP_Checked(sender, e)
                    End Sub)
            Return
        End If

        ' Drives are only listed the first time MTP is chosen, or while nothing is selected; an
        ' existing selection is kept.
        If cboMtpDrives.SelectedItem Is Nothing Then
            Me.BtnRefreshMtpDrives_Click(sender, e)
        End If
    End Sub

    Private Sub UpdateHeaderCheckBox()

        ' Sets each header to a tri-state value: checked when every layer has the flag, unchecked
        ' when none do, indeterminate (Nothing) otherwise. For example, 3 layers with 2 exported
        ' gives Nothing. An empty list satisfies All, so both headers show as checked.
        If ListOfLayers.All(Function(androidLayer) androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = True

        ElseIf ListOfLayers.All(Function(androidLayer) Not androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = False
        Else
            Me.ChkExportHeader.IsChecked = Nothing

        End If

        If ListOfLayers.All(Function(androidLayer) androidLayer.IsEditable) Then
            Me.ChkEditableHeader.IsChecked = True

        ElseIf ListOfLayers.All(Function(androidLayer) Not androidLayer.IsEditable) Then
            Me.ChkEditableHeader.IsChecked = False
        Else
            Me.ChkEditableHeader.IsChecked = Nothing
        End If

    End Sub

    Private Sub ChkExportHeader_Click(sender As Object, e As RoutedEventArgs) Handles ChkExportHeader.Click
        ' An indeterminate header reads as False through GetValueOrDefault, so such a click clears
        ' the flag on every layer.
        Dim checkall As Boolean = ChkExportHeader.IsChecked.GetValueOrDefault

        For Each item As GSFNAV.Android.AndroidLayer In ListOfLayers
            item.IsExported = checkall
        Next
    End Sub

    Private Sub ChkEditableHeader_Click(sender As Object, e As RoutedEventArgs) Handles ChkEditableHeader.Click
        Dim checkall As Boolean = ChkEditableHeader.IsChecked.GetValueOrDefault

        For Each item As GSFNAV.Android.AndroidLayer In ListOfLayers
            item.IsEditable = checkall
        Next
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub BtnSelectOutputPath_Click(sender As Object, e As RoutedEventArgs) Handles BtnSelectOutputPath.Click
        ' The dialog starts from the last export folder setting and filters on .nav files.
        Dim outputFilePath As String = BrowserDialogs.BrowserDialogs.GetGenericSaveFileDialog(My.Resources.Resources.ProjetGSFNAVNavNav, ".nav", My.Settings.lastExportAndroidOutputPath, My.Resources.Resources.SélectionnezUnFichierNav)

        ' An empty result means the dialog was cancelled, so the previous path stays in the box.
        If outputFilePath <> "" Then
            Me.TxtOutputPath.Text = outputFilePath
        End If
    End Sub

    Private Sub ProWindow_Loaded(sender As Object, e As RoutedEventArgs)

        UpdateHeaderCheckBox()

        ' Pre-fills the output with a unique path derived from the last used one, so a repeated
        ' export does not reuse the same file name; with no saved path the box stays empty.
        Me.TxtOutputPath.Text = If(My.Settings.lastImportAndOutputPath <> "", FileHelper.File.GetUniqueOutputPath(My.Settings.lastImportAndOutputPath), "")

    End Sub

    ''' <summary>Refresh the list of MTP Drives.</summary>
    Private Async Sub BtnRefreshMtpDrives_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefreshMtpDrives.Click
        ' The button stays disabled until the Finally block. RadMTP_Checked can still start
        ' another refresh meanwhile, which is why the token list exists.
        Me.BtnRefreshMtpDrives.IsEnabled = False

        ' Only the last action need to be done by cancelation any previous call of this function
        _cancellationTokenList.ForEach(Sub(token) token.Cancel())

        ' Create a new cancellation token for this call, and add it to the list of tokens
        Dim cancelToken = New System.Threading.CancellationTokenSource()
        _cancellationTokenList.Add(cancelToken)

        Try
            Me.ProgressBarMtp.Visibility = Visibility.Visible

            ' Get the list of MTP drives
            Dim foundDrives = Await MTP.MTP.GetListOfDrives()

            ' The cancelToken is cancelled either an other call of this function called has bee done, or that the windows is closing
            If cancelToken.IsCancellationRequested Then Exit Sub

            ' Drives are ordered by MtpDriveComparer before display, and the first one is
            ' selected, or Nothing when no device is found.
            foundDrives.Sort(New MTP.MtpDriveComparer)

            ' Load the list of all available drive into the comboBox
            Me.ListOfMtpDrives.Clear()
            For Each drive In foundDrives
                Me.ListOfMtpDrives.Add(drive)
            Next
            ' SelectedItem of Nothing is what Validate later rejects for MTP output.
            Me.cboMtpDrives.SelectedItem = Me.ListOfMtpDrives.FirstOrDefault

        Catch ex As Exception
            ' Any failure while listing devices is reported as a warning, and the combo keeps
            ' whatever it held before.
            MessageBox.Show(Me, My.Resources.Resources.ImpossibleDeListerLesAppareilsMTP, Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)

        Finally
            Me.ProgressBarMtp.Visibility = Visibility.Hidden
            Me.BtnRefreshMtpDrives.IsEnabled = True
            ' Runs also when the call exits early after cancellation, so each token is always
            ' removed from the list.
            _cancellationTokenList.Remove(cancelToken)

        End Try
    End Sub

    Private Async Sub BtnOK_ClickAsync(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Dim outputPath As String
        ' These checks are handed to ExportToFileTask, which applies them to the exported feature
        ' layers.
        Dim validationRequiredList As New List(Of TaskValidation)
        validationRequiredList.Add(TaskValidation.Selection)
        validationRequiredList.Add(TaskValidation.EditMode)
        validationRequiredList.Add(TaskValidation.InputLayersProjected)
        validationRequiredList.Add(TaskValidation.InputLayerNotEmpty)
        validationRequiredList.Add(TaskValidation.InputLayersZM)
        Dim allProcessinSteps As New List(Of Processing.ProcessingTask)

        currentAprxProject = Project.Current.Path
        Dim copySaved As Boolean = False

        ' The path is stored before validation, so it is remembered even when the export is
        ' refused.
        My.Settings.lastImportAndOutputPath = Me.TxtOutputPath.Text

        Try
            ' Verify inputs
            Await Validate()

            ' Disabled only after Validate, because Validate may show Yes/No prompts owned by this
            ' window.
            Me.IsEnabled = False

            Dim tempPath As String = FileHelper.File.CreateUniqueTempFolder()
            ' For file output the chosen path is used as is. For MTP the .nav file is written into
            ' the temporary folder under the map name, e.g. name Carte gives <temp>\Carte.nav, and
            ' is copied to the device later.
            If Me.radFichiers.IsChecked Then
                outputPath = Me.TxtOutputPath.Text
            Else
                outputPath = Path.Combine(tempPath, Me.TxtOutputName.Text & ".nav")
            End If

            ' Edits and the project are saved first so that the copy made next contains them.
            Await Project.Current.SaveEditsAsync()
            Await Project.Current.SaveAsync()

            ' Create a copy of the aprx in the temp folder
            Await SaveDocumentAsCopyAsync(tempPath)
            ' Tells the Finally block that the open project is now the temporary copy and the
            ' original must be reopened.
            copySaved = True

            ' Get the layers to export
            Dim visibleLayers As List(Of GSFNAV.Android.AndroidLayer) = _listOfLayers.Where(Function(l) l.IsExported).ToList()
            ' Get value of selection checkBox
            Dim useSelection As Boolean? = Me.chkUseSelection.IsChecked

            ' Feature counts are read inside QueuedTask.Run, on the Pro worker thread.
            Await QueuedTask.Run(
                Sub()
                    ' Keep only the layers with selected features, or without any feature
                    If useSelection Then
                        ' With the selection option on, a layer with 5 features and 0 selected is
                        ' dropped, while a layer with 0 features is kept. This matches the layers
                        ' Validate listed as not being processed.
                        visibleLayers = visibleLayers.Where(Function(x) x.SelectedFeatureCount > 0 Or x.FeatureCount = 0).ToList()
                    End If
                End Sub)

            ' The export uses the active map and its current view extent.
            Dim exportAndroidTask As New GSFNAV.Android.ExportAndroidTask(visibleLayers, Me.chkUseSelection.IsChecked.GetValueOrDefault, MapView.Active.Extent, outputPath, Me, MapView.Active.Map, Nothing, False)

            allProcessinSteps.Add(exportAndroidTask)

            ' Steps run in list order, so the transfer comes after the export that writes the .nav
            ' and .geo files. Path.ChangeExtension turns <temp>\Carte.nav into <temp>\Carte.geo.
            If Me.radMTP.IsChecked Then
                ' Both the .nav file and its .geo sibling (same name, .geo extension) go to
                ' "ValvobexMaps". Validate checks exactly these two names in that folder.
                Dim mtpTransferTask As New GSFNAV.Android.AndroidMtpTransferTask(Me.cboMtpDrives.SelectedItem, "ValvobexMaps", {outputPath, Path.ChangeExtension(outputPath, ".geo")}, Me, Nothing)
                allProcessinSteps.Add(mtpTransferTask)
            End If

            ' The output folder and file name are split from outputPath. The wrapper runs the
            ' listed steps together with the validation list and the selection flag.
            Dim exportToFileTask As New OutilsProTask.ExportToFileTask(Me,
                                                                       visibleLayers.Select(Function(x) x.FeatureLayer).ToList,
                                                                       Path.GetDirectoryName(outputPath),
                                                                       Path.GetFileName(outputPath),
                                                                       allProcessinSteps,
                                                                       useSelection.GetValueOrDefault,
                                                                       validationRequiredList,
                                                                       True)

            Await exportToFileTask.ExecuteAsync()

            ' Reached only when every step finished without throwing; the window then closes.
            MessageBox.Show(Me, My.Resources.Resources.OpérationTerminée, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

            Me.Close()

        Catch ex As OperationCanceledException
            'User cancel by clicking no
            MessageBox.Show(Me, My.Resources.Resources.OpérationInterrompue, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As ApplicationException
            ' Validation and task failures that are raised as ApplicationException carry a message
            ' meant for the user, so only that message is shown.
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            ' Any other exception goes to the generic unexpected-error window.
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)

        Finally
            ' The temporary copy is marked clean so it does not prompt to save. It is also removed
            ' from the recent projects list before switching back.
            If copySaved Then
                Project.Current.SetDirty(False)
                Project.RemoveRecentProject(Project.Current.Path)
            End If

            ' Suppress the temp folder
            Try
                ' Removes the shared temp folder and everything under it; failures such as locked
                ' files are ignored so the original project is still reopened.
                FileIO.FileSystem.DeleteDirectory(FileHelper.File.TempFolderPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                'Do nothing
            End Try

            If copySaved Then
                ' Reopens the project that was open before the export; the call is not awaited.
                ArcGIS.Desktop.Core.Project.OpenAsync(currentAprxProject)
            End If

            Me.IsEnabled = True

        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure throws. An ApplicationException means the input is
    ''' invalid, and an OperationCanceledException means the user answered No. Both are caught in
    ''' BtnOK_ClickAsync.
    ''' </summary>
    Private Async Function Validate() As Task

        ' Check if at least one file has been checked
        If Not ListOfLayers.Any(Function(androidLayer) androidLayer.IsExported) Then
            Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierAuMoinsUneCoucheÀExporter)
        End If

        ' Check if selected layer has selected features
        If Me.chkUseSelection.IsChecked Then
            ' Lists exported layers that have features but no selection. Layers with no features
            ' are not listed, since they are kept anyway.
            Dim layersWithoutselection As List(Of String) = ListOfLayers.Where(Function(x) x.IsExported AndAlso x.FeatureCount > 0 AndAlso x.SelectedFeatureCount = 0).Select(Function(x)
                                                                                                                                                                                          Return x.Name
                                                                                                                                                                                      End Function).ToList

            If layersWithoutselection.Count > 0 Then
                If MessageBox.Show(Me, My.Resources.Resources.LesCouchesSuivantesNontAucuneSélectionEtNeSerontPasTraitées & vbNewLine & String.Join(vbNewLine, layersWithoutselection), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                    ' Answering No stops the whole export; Yes continues, and these layers are
                    ' filtered out later.
                    Throw New OperationCanceledException
                End If
            End If
        End If

        ' Check if an output file has been selected for exporting to a file
        If Me.radFichiers.IsChecked Then
            ' Check if output path value exist if export is to file
            If (Me.TxtOutputPath.Text = "") Then
                Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierLemplacementDuRésultat)
            End If
        Else
            ' Check if an MTP drive has been selected for exporting to MTP
            If Me.cboMtpDrives.SelectedItem Is Nothing Then
                Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierLappareilMTPPourLeRésultat)
            End If
            ' Check if output name has a value if export is to Android
            If (Me.TxtOutputName.Text = "") Then
                Throw New ApplicationException(My.Resources.Resources.VousDevezSpécifierLeNomDeLaCarte)
            End If

            ' Check if a folder with the same name already exists on the device
            Dim MtpDestFolder As MTP.MtpFolder = CType(Me.cboMtpDrives.SelectedItem, MTP.MtpDrive).GetFolder("ValvobexMaps")

            Dim MtpNavFileName As String = Me.TxtOutputName.Text & ".nav"
            Dim MtpGeoFileName As String = Me.TxtOutputName.Text & ".geo"

            ' If at least one of the files exist
            If MtpDestFolder IsNot Nothing Then
                ' Case-insensitive, so an existing CARTE.NAV on the device blocks the name Carte.
                If MtpDestFolder.GetFiles.FirstOrDefault(Function(mptFile) mptFile.Name.ToLower = MtpNavFileName.ToLower OrElse mptFile.Name.ToLower = MtpGeoFileName.ToLower) IsNot Nothing Then
                    ' The folder already exists
                    Throw New ApplicationException(My.Resources.Resources.UneCarteDuMêmeNomExisteDéjàSurLappareil)
                End If
            End If
        End If

        Dim reservedLayerNameFound As List(Of String) = New List(Of String)

        ' Table names are read on the Pro worker thread, and each table is disposed by the Using
        ' block.
        Await QueuedTask.Run(
            Sub()
                Dim exportandroidLayerName = From lr In Me.ListOfLayers
                                             Where lr.IsExported
                                             Select lr

                ' Reserved names are matched on the lowercased underlying table name, not the
                ' layer name, but the original spelling is shown to the user.
                For Each Item As GSFNAV.Android.AndroidLayer In exportandroidLayerName
                    ' Get all layer visible
                    Using ftrCls As Table = Item.FeatureLayer.GetTable
                        ' Check for reserve name
                        If GSFNAV.Android.Android.RESERVED_LAYER_NAMES.Contains(ftrCls.GetName.ToLower) Then
                            reservedLayerNameFound.Add(ftrCls.GetName)
                        End If
                    End Using
                Next
            End Sub)

        ' One match and several matches use different messages; No to either cancels the export.
        If reservedLayerNameFound.Count = 1 Then
            If MessageBox.Show(Me, String.Format(My.Resources.Resources.LaCouche0SeraRemplacéeParLaCoucheGabaritDeGSFNAV, reservedLayerNameFound.Single), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Throw New OperationCanceledException
            End If
        ElseIf reservedLayerNameFound.Count > 1 Then
            If MessageBox.Show(Me, String.Format(My.Resources.Resources.LesCouches0SerontRemplacéesParLesCouchesDeGSFNAV, String.Join(", ", reservedLayerNameFound)), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                Throw New OperationCanceledException
            End If
        End If

    End Function

    ''' <summary>
    ''' Saves the current project as TempAndroid.aprx inside the given folder, after which the open
    ''' project is that copy.
    ''' </summary>
    Private Async Function SaveDocumentAsCopyAsync(tempPath As String) As Task(Of String)
        Dim tempAprxPath As String
        tempAprxPath = Path.GetFullPath(Path.Combine(tempPath, "TempAndroid.aprx"))
        Await Project.Current.SaveAsAsync(tempAprxPath, True)

        Return tempAprxPath
    End Function

    ''' <summary>
    ''' Rebuilds the layer list through the shared AndroidLayer helper, which calls
    ''' UpdateHeaderCheckBox so the headers match the new layers. PropertyChanged is raised
    ''' afterwards so bindings on ListOfLayers refresh.
    ''' </summary>
    Private Async Function ReloadAndroidLayers(e As ActiveMapViewChangedEventArgs) As Task
        ' Reload windows ListOfLayers
        Await GSFNAV.Android.AndroidLayer.ReloadAndroidLayers(_listOfLayers, Sub() UpdateHeaderCheckBox())

        ' Notify Window of new content
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfLayers"))
    End Function

    ''' <summary>
    ''' Override of the LayerWindow reload hook; it delegates to ReloadAndroidLayers with no event
    ''' arguments.
    ''' </summary>
    Protected Overrides Async Function ReloadLayers() As Task
        Await ReloadAndroidLayers(Nothing)
    End Function

End Class
