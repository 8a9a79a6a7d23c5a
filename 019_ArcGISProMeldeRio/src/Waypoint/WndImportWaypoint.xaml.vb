' Defines the dialog that imports waypoint ".geogsf" files into a point feature layer of the
' active map, taken either from local files or from files listed on a cloud portal over FTP. Local
' files sit in FilesToImport as checked items kept in step with a tri-state header box. Cloud
' entries come from RefreshCloudEntries, which gets a token through GetToken, lists FTP files,
' keeps those of active machines and hands them to SetCloudEntries for a filtered, sorted, grouped
' view. BtnOK_OnClick calls ValidateUI first, downloads checked cloud files if needed, then runs
' an ImportWaypointTask inside an ImportTask, with an optional date range.
Imports ARCGIS.DESKTOP.FRAMEWORK.DIALOGS
Imports ARCGIS.CORE.CIM
Imports ARCGIS.DESKTOP.MAPPING
Imports ARCGISPRO_MELDERIO.BROWSERDIALOGS
Imports ArcGISPro_MeldeRio.PortailVALVOBEX.PortailVALVOBEXManager
Imports ARCGISPRO_MELDERIO.FILEHELPER.FILE
Imports ARCGISPRO_MELDERIO.OUTILSPROTASK.BASETASK
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports ARCGISPRO_MELDERIO.FTP
Imports ARCGISPRO_MELDERIO.OUTILSPROTASK
Imports ARCGISPRO_MELDERIO.GEOPROCESS
Imports ARCGISPRO_MELDERIO.WPFHELPERS
Imports LanviNia
Imports System.ComponentModel
Imports C1.WPF.FlexGrid
Imports ARCGISPRO_MELDERIO.ENCRYPTION
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Namespace Waypoint
Public Class WndImportWaypoint
    Inherits LayerWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Holds each chosen local file path with its own checked flag; each item's PropertyChanged is
    ''' wired to UpdateHeaderCheckBox when it is added.
    ''' </summary>
    Public ReadOnly Property FilesToImport As New ObservableCollection(Of CheckedItem(Of String))

#Region "Data"
    Private _lowerDate As DateTime?

    Public Property LowerDate() As DateTime?
        Get
            Return _lowerDate
        End Get
        Set
            _lowerDate = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LowerDate)))
        End Set
    End Property

    Private _upperDate As DateTime?

    Public Property UpperDate() As DateTime?
        Get
            Return _upperDate
        End Get
        Set
            _upperDate = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(UpperDate)))
        End Set
    End Property

    Private _cloudEntries As List(Of FtpEntry)

    Public ReadOnly Property CloudEntries As List(Of FtpEntry)
        Get
            Return _cloudEntries
        End Get
    End Property

    Public Property CloudEntriesView As ICollectionView

    Private _listOfLayers As List(Of FeatureLayer)

    Public Property ListOfLayers As List(Of FeatureLayer)
        Get
            Return _listOfLayers
        End Get
        Set
            _listOfLayers = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ListOfLayers)))
        End Set
    End Property

    ''' <summary>
    ''' Walks the entry tree depth-first, descending into folders and collecting only checked
    ''' non-folder entries, including entries that the view filter hides. Example: root [folder A {x
    ''' checked, y unchecked}, z checked] gives [x, z].
    ''' </summary>
    Public ReadOnly Property SelectedCloudEntries(Optional entries As List(Of FtpEntry) = Nothing) As List(Of FtpEntry)
        Get
            If entries Is Nothing Then entries = CloudEntries

            Dim result = New List(Of FtpEntry)

            For Each entry In entries
                If entry.IsFolder Then
                    result.AddRange(SelectedCloudEntries(entry.Entries))
                Else
                    If entry.IsChecked Then result.Add(entry)
                End If
            Next

            Return result
        End Get
    End Property

    ''' <summary>
    ''' The initializer runs once, when the window is created, so later changes to the saved
    ''' credentials are not seen by this property.
    ''' </summary>
    Public ReadOnly Property IsCloudLoginValid As Boolean = Not String.IsNullOrEmpty(My.MySettings.Default.portailVALVOBEXUsername) AndAlso Not String.IsNullOrEmpty(My.MySettings.Default.portailVALVOBEXPassword)

    Private _isSuperAdmin As Boolean

    Public ReadOnly Property IsSuperAdmin As Boolean
        Get
            Return _isSuperAdmin
        End Get
    End Property

    Private _clients As List(Of LabeledItem)

    Public ReadOnly Property Clients As List(Of LabeledItem)
        Get
            Return _clients
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Set while FtpEntry_PropertyChanged propagates a check state, so the IsChecked changes it
    ''' makes do not re-enter the handler.
    ''' </summary>
    Private _suppressPropertyChangedEvent As Boolean = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' InitializeCloudContent is an Async Sub and is not awaited, so the client list can arrive
    ''' after the constructor has returned.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeCloudContent()

        ' Hides the output control's layer label.
        uscGeoprocessingOutput.LblLayer.Visibility = Visibility.Collapsed
    End Sub

#End Region

#Region "ButtonClick"

    Private Sub BtnChooseFilesToImport_OnClick(sender As Object, e As RoutedEventArgs)
        Dim fileFilterName = My.Resources.GPSFileGpxGeogsfLogpkgGpxGeogsfLogpkg

        Dim extension = New List(Of String)
        extension.Add(".geogsf")

        Dim files = BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(fileFilterName, extension, My.Settings.lastImportWaypointPath, My.Resources.SélectionnerUnGeogsf, True)

        For Each selectedFile In files
            Dim item = New CheckedItem(Of String)(selectedFile, True)
            ' Subscribing per item makes any single check change recompute the header box.
            AddHandler item.PropertyChanged, AddressOf UpdateHeaderCheckBox
            Me.FilesToImport.Add(item)
        Next

        UpdateHeaderCheckBox()
    End Sub

    Private Sub BtnDeleteSelected_OnClick(sender As Object, e As RoutedEventArgs)
        ' The selected items are copied with ToList before removal, because removing rows changes
        ' dataGrid.SelectedItems while it is being enumerated.
        If dataGrid.SelectedItem Is Nothing Then Return

        For Each item As CheckedItem(Of String) In dataGrid.SelectedItems.OfType(Of CheckedItem(Of String)).ToList
            Me.FilesToImport.Remove(item)
        Next
    End Sub

    Private Sub chkHeader_Click(sender As Object, e As RoutedEventArgs) Handles chkHeader.Click
        ' An indeterminate header (Nothing) counts as unchecked, so clicking it from the mixed
        ' state clears every item.
        Dim isChecked = chkHeader.IsChecked.GetValueOrDefault

        For Each item In Me.FilesToImport
            item.IsChecked = isChecked
        Next
    End Sub

    ''' <summary>
    ''' Sets the header to a three-way state. Example: 3 files with 2 checked gives Nothing
    ''' (indeterminate). An empty list satisfies the first All, so the header shows checked.
    ''' </summary>
    Private Sub UpdateHeaderCheckBox() 'Handles CheckedItem event 
        If Me.FilesToImport.All(Function(fileItem) fileItem.IsChecked) Then
            chkHeader.IsChecked = True
        ElseIf Me.FilesToImport.All(Function(fileItem) Not fileItem.IsChecked) Then
            chkHeader.IsChecked = False
        Else
            chkHeader.IsChecked = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Throws ApplicationException with a localized message on the first failing rule;
    ''' BtnOK_OnClick shows that message as information rather than as an unexpected error.
    ''' </summary>
    Private Sub ValidateUI()
        If radCloud.IsChecked.GetValueOrDefault Then
            If Not SelectedCloudEntries().Any Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)
        Else
            If Not _filesToImport.Any(Function(item) item.IsChecked) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUnFichierÀImporter)

            ' Only checked files with a ".geogsf" extension, in any letter case, are probed for a
            ' waypoint table; the first one that fails stops validation.
            For Each fileToImport In (From item In _filesToImport Where item.IsChecked AndAlso Path.GetExtension(item.Item).ToLower = ".geogsf" Select item.Item)
                If Not (GSFNAV.Windows.GSFNAVWindows.IsWaypointGeogsf(fileToImport) OrElse GSFNAV.Android.AndroidGeogsfManager.IsGeogsfFromAndroid(fileToImport)) Then _
                    Throw New ApplicationException(My.Resources.LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableWaypoint + vbCrLf + fileToImport)
            Next
        End If

        If chkFilterByDate.IsChecked.GetValueOrDefault Then
            If Not LowerDate.HasValue Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLaDateDeDébut)
            If Not UpperDate.HasValue Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLaDateDeFin)
            ' Equal start and end dates are rejected as well, so the range must have positive
            ' length.
            If LowerDate >= UpperDate Then Throw New ApplicationException(My.Resources.LaDateDeDébutDoitÊtreAvantLaDateDeFin)
        End If

        ' Runs last, so file and date problems are reported before output-layer problems.
        uscGeoprocessingOutput.Validate()
    End Sub

    Private Sub BtnChooseLowerDate_OnClick(sender As Object, e As RoutedEventArgs)
        popupLowerDate.IsOpen = True
    End Sub

    Private Sub CalendarLowerDate_SelectedDatesChanged(sender As Object, e As SelectionChangedEventArgs)
        popupLowerDate.IsOpen = False
    End Sub

    Private Sub BtnChooseUpperDate_OnClick(sender As Object, e As RoutedEventArgs)
        popupUpperDate.IsOpen = True
    End Sub

    Private Sub CalendarUpperDate_SelectedDatesChanged(sender As Object, e As SelectionChangedEventArgs)
        popupUpperDate.IsOpen = False
    End Sub

    Private Sub RadLocalFiles_OnChecked(sender As Object, e As RoutedEventArgs)
        ' Switching back to local files drops any list built earlier.
        FilesToImport.Clear()
    End Sub

    Private Sub RadCloud_OnChecked(sender As Object, e As RoutedEventArgs)
        My.Settings.lastTypeGPSImport = 3

        ' Listing is refreshed each time the cloud option is chosen, which also clears the local
        ' file list.
        RefreshCloudEntries()
    End Sub

    Private Sub SetCloudEntries(entries As List(Of FtpEntry))
        ' Handlers are attached to the whole tree, folders included, so check changes inside
        ' folders also reach FtpEntry_PropertyChanged.
        SetupEntryCheckedEventHandler(entries)

        _cloudEntries = entries

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CloudEntries)))

        CloudEntriesView = CollectionViewSource.GetDefaultView(Me.CloudEntries)
        ' Shows only non-folder entries whose Group equals the Waypoints resource and whose name
        ' ends with "_waypoint.geogsf", ignoring case.
        CloudEntriesView.Filter = Function(o)
                                      Dim entry = CType(o, FtpEntry)
                                      If entry.IsFolder Then Return False
                                      If entry.Group <> My.Resources.Waypoints Then Return False
                                      Return IsFileSupported(entry.FileName)
                                  End Function
        ' Newest entries by LogDate come first, grouped by machine name.
        CloudEntriesView.SortDescriptions.Add(New SortDescription(NameOf(FtpEntry.LogDate), ListSortDirection.Descending))
        CloudEntriesView.GroupDescriptions.Add(New PropertyGroupDescription(NameOf(FtpEntry.MachineName)))

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CloudEntriesView)))
    End Sub

    Private Sub SetupEntryCheckedEventHandler(entries As List(Of FtpEntry))
        For Each entry In entries
            AddHandler entry.PropertyChanged, AddressOf FtpEntry_PropertyChanged
            If entry.IsFolder Then
                SetupEntryCheckedEventHandler(entry.Entries)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The catch returns False when the call throws, for instance when fileName is Nothing.
    ''' </summary>
    Private Function IsFileSupported(fileName As String) As Boolean
        Try
            Return fileName.ToLower.EndsWith("_waypoint.geogsf")
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub FtpEntry_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only IsChecked changes are handled; other property notifications pass through.
        If e.PropertyName <> NameOf(FtpEntry.IsChecked) Then Exit Sub

        If _suppressPropertyChangedEvent Then Exit Sub
        Try
            _suppressPropertyChangedEvent = True
            ' Exit Sub inside Try still runs the Finally block, so the suppression flag is always
            ' reset.
            If CType(sender, FtpEntry).IsChecked Is Nothing Then Exit Sub

            ' Copies the new state to every row selected in the grid, so checking one of several
            ' selected rows checks them all.
            Dim CheckState As Boolean = CType(sender, FtpEntry).IsChecked.Value
            For Each item In FlexGrid.SelectedItems
                CType(item, FtpEntry).IsChecked = CheckState
            Next
        Finally
            _suppressPropertyChangedEvent = False
        End Try
    End Sub

    Private Sub FlexGrid_OnLoadedRows(sender As Object, e As EventArgs)
        ' Collapses every group row except the one named by the RecentFiles resource.
        For Each row As GroupRow In FlexGrid.Rows.OfType(Of GroupRow)
            If row.Group.Name <> My.Resources.RecentFiles Then
                row.IsCollapsed = True
            End If
        Next
    End Sub

#End Region

#Region "ComboBox"

    Private Sub CboClient_OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Changing the client gives a different client-specific token in GetToken, so the listing
        ' is fetched again.
        RefreshCloudEntries()
    End Sub

#End Region

#Region "Window Management"
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The client list is loaded only for the account recognised by comparing the lowercased saved
    ''' username with one fixed name; each client becomes a LabeledItem of name and ID, ordered by
    ''' name. Any failure opens the unexpected-error window.
    ''' </summary>
    Private Async Sub InitializeCloudContent()
        Try
            _isSuperAdmin = My.Settings.portailVALVOBEXUsername.ToLower = "admin@portal.example"
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSuperAdmin)))

            If _isSuperAdmin Then
                Dim token = Await GetAccessToken()
                Dim clientList = Await GetClients(token)

                Dim clientItems = New List(Of LabeledItem)
                For Each portalClient In clientList.OrderBy(Function(c) c.Name)
                    clientItems.Add(New LabeledItem(portalClient.Name, portalClient.ID))
                Next
                _clients = clientItems

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Clients)))
            End If
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Controls stay disabled while the download and import run and are enabled again in Finally
    ''' whatever the outcome.
    ''' </summary>
    Private Async Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
        Dim taskValidations = New List(Of BaseTask.TaskValidation)
        Dim processingTasks = New List(Of Processing.ProcessingTask)

        Dim importJob As ImportTask = Nothing
        Try
            ValidateUI()
            Me.IsEnabled = False

            Dim files = New Dictionary(Of String, Exception)
            Dim filesToProcess As List(Of String)

            If radCloud.IsChecked.GetValueOrDefault Then
                Dim token = Await GetToken()
                Dim pwd = Await GetPWD(token)

                ' Cloud files are downloaded into a fresh temporary folder before the import reads
                ' them from disk.
                Dim fromCloudFileOutput = CreateUniqueTempFolder()

                Dim ftpTask = New FTPDownloadTask(pwd, SelectedCloudEntries(), fromCloudFileOutput, Me)
                Await ftpTask.Execute

                ' Failed downloads are recorded here and are not in OutputPaths, so they are
                ' skipped, and shown after the import.
                For Each kvp In ftpTask.DownloadErrors
                    files.Add(kvp.Key, kvp.Value)
                Next

                ' OfType(Of String) also drops Nothing values, so only paths that were actually
                ' written reach the import.
                filesToProcess = ftpTask.OutputPaths.Values.OfType(Of String).ToList
            Else
                filesToProcess = _filesToImport.Where(Function(item) item.IsChecked).Select(Function(item) item.Item).ToList
            End If

            ' The output control's selection gives the target layer; its Validate call in
            ' ValidateUI runs before this line.
            Dim layer = uscGeoprocessingOutput.SelectedProcessingOutput.FeatureLayer

            Dim waypointTask As ImportWaypointTask
            If chkFilterByDate.IsChecked.GetValueOrDefault Then
                ' LowerDate.Value and UpperDate.Value cannot fail here because ValidateUI already
                ' required both when the date filter is on.
                waypointTask = New ImportWaypointTask(filesToProcess, layer, MapView.Active.Map, LowerDate.Value, UpperDate.Value, Me)
                processingTasks.Add(waypointTask)
            Else
                waypointTask = New ImportWaypointTask(filesToProcess, layer, MapView.Active.Map, Me)
                processingTasks.Add(waypointTask)
            End If

            importJob = New ImportTask(Me, layer, processingTasks, taskValidations)
            Await importJob.ExecuteAsync

            ' Download failures are shown only after the import of the other files has completed.
            If files.Any Then
                Dim wnd As New DALNOREL.GPS.WndImportErrors(files)
                wnd.Owner = Me
                wnd.ShowDialog()
            End If

            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.OpérationTerminée, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Me.Close()
        Catch ex As OperationCanceledException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.OpérationInterrompue, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As ApplicationException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            Me.IsEnabled = True
            ' EndOperations runs after success, cancellation or error, but only once the
            ' ImportTask has been created.
            If importJob IsNot Nothing Then importJob.EndOperations()
        End Try
    End Sub

    Private Async Sub WndImportWaypoint_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' The File column accepts both value and condition filtering, with a Contains condition;
        ' the FileSize column gets no filter.
        FlexGridFilter.GetColumnFilter(FlexGrid.Columns("File")).FilterType = C1.WPF.FlexGrid.FilterType.Both
        FlexGridFilter.GetColumnFilter(FlexGrid.Columns("File")).ConditionFilter.Condition1.Operator = C1.WPF.FlexGrid.ConditionOperator.Contains
        FlexGridFilter.GetColumnFilter(FlexGrid.Columns("FileSize")).FilterType = C1.WPF.FlexGrid.FilterType.None
        ' Limits the output choice to point layers, matching the point geometry that waypoints
        ' produce.
        uscGeoprocessingOutput.Filter = Function(layer) layer.ShapeType = esriGeometryType.esriGeometryPoint

        uscGeoprocessingOutput.EsriGeometry = esriGeometryType.esriGeometryPoint
    End Sub

    ''' <summary>
    ''' Reloads the layers of the output control, passing an empty string.
    ''' </summary>
    Protected Overrides Async Function ReloadLayers() As Task
        Await uscGeoprocessingOutput.ReloadLayers("")
    End Function

#End Region

#Region "Operational Methods"

    ''' <summary>
    ''' Blocks mouse input and shows a wait cursor during the fetch; Finally restores both,
    ''' including on the early exit when no token is available.
    ''' </summary>
    Private Async Sub RefreshCloudEntries()
        Dim token As String
        Dim pwd As String
        Dim entries As List(Of FtpEntry) = Nothing
        Dim filteredEntries As List(Of FtpEntry)
        Dim machines As List(Of PortailVALVOBEXManager.Machine)

        Me.IsHitTestVisible = False
        Mouse.OverrideCursor = Cursors.Wait

        Me.FilesToImport.Clear()

        Try
            token = Await GetToken()
            ' GetToken returns Nothing when no client is chosen yet for the account that must pick
            ' one, and then the listing is left unchanged.
            If token Is Nothing Then Exit Sub
            pwd = Await GetPWD(token)

            machines = Await GetActiveMachines(token)
            entries = Await FTPManager.GetFilesOnFTP(pwd)
            ' Keeps an entry only when some active machine matches both its ID and its name, so an
            ' entry whose machine was renamed or deactivated drops out.
            filteredEntries = entries.Where(Function(e) machines.Any(Function(m) m.ID = e.MachineID AndAlso m.Name = e.MachineName)).ToList

            SetCloudEntries(filteredEntries)
        Catch ex As Exception
            ' On any failure a generic message is shown and the view is reset to an empty list, so
            ' stale entries are not kept.
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.ImpossibleDeListerLesFichiersSurLeCloud, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            SetCloudEntries(New List(Of FtpEntry))
        Finally
            Me.IsHitTestVisible = True
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Normal accounts get a token from the saved username and the decrypted saved password. The
    ''' account that picks clients needs a selected client, and its token is exchanged for one for
    ''' that client's ID; without a selection it returns Nothing.
    ''' </summary>
    Private Async Function GetToken() As Task(Of String)
        If Not _isSuperAdmin OrElse Me.cboClient.SelectedValue IsNot Nothing Then
            Dim token = Await GetAccessToken(My.Settings.portailVALVOBEXUsername, AesEncryption.DecryptString(My.Settings.portailVALVOBEXPassword))

            If _isSuperAdmin Then
                token = Await GetClientSpecificAccessToken(CStr(Me.cboClient.SelectedValue), token)
            End If

            Return token
        End If

        Return Nothing
    End Function

#End Region

End Class
End Namespace
