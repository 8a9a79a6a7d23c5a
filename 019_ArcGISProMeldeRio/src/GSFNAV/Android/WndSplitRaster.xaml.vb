' Splits the selected raster layer of the active map into tiles in a chosen folder, with
' SplitRasterTask doing the actual split. Connected raster layers are reloaded into ListOfLayers
' and announced through PropertyChanged for the layer combo. The output projection comes from the
' active map or from a coordinate system dialog and is held in SR, whose setter refreshes
' ProjectionText. On OK, UI inputs are checked first, then raster properties on the QueuedTask
' thread, and the window is disabled while the split runs. Exceptions are turned into messages by
' type, and the Finally block re-enables the window.
Imports ArcGIS.Core.Data.Raster
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports ExifMetadata
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace GSFNAV.Android
Public Class WndSplitRaster
    Inherits ArcGISPro_MeldeRio.WpfHelpers.LayerWindow
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Refilled in place by ReloadLayers; a plain List raises no change events, so a "ListOfLayers"
    ''' PropertyChanged is raised after each refill to refresh the binding.
    ''' </summary>
    Public Property ListOfLayers As New List(Of RasterLayer)
    ''' <summary>
    ''' Last projection returned by the coordinate system dialog, kept apart from SR so
    ''' radProjCustom_Checked can reapply it after switching back from the map projection.
    ''' </summary>
    Private customSR As SpatialReference

    Private _sr As SpatialReference
    ''' <summary>
    ''' The setter announces ProjectionText instead of SR, since that label text is what is built
    ''' from this value.
    ''' </summary>
    Private Property SR As SpatialReference
        Get
            Return _sr
        End Get
        Set(value As SpatialReference)
            _sr = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjectionText"))
        End Set
    End Property
    Public ReadOnly Property ProjectionText As String
        Get
            ' With no projection chosen, _sr?.Name gives Nothing, so the label shows only the
            ' prefix and the colon.
            Return My.Resources.ProjectionUtilisée & ": " & _sr?.Name
        End Get
    End Property

    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs)
        txtOutput.Text = My.Settings.lastTuilesAndroid
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Reads raster properties, which is why BtnOK_Click runs it inside QueuedTask.Run. Only U8 and
    ''' U16 pixel types pass; .ecw paths are refused regardless of case, and so is an unknown
    ''' spatial reference, each as an ApplicationException shown as a plain message.
    ''' </summary>
    Private Sub ValidateRaster(layer As RasterLayer)
        Dim PixelType = layer.GetRaster.GetPixelType
        If Not (PixelType = RasterPixelType.U16 Or
            PixelType = RasterPixelType.U8) Then
            Throw New ApplicationException(My.Resources.RasterNonSupportéSeulementLesRastersAvecBandes8BitEt16BitSontSupportés)
        End If

        If String.Equals(Path.GetExtension(layer.GetPath().AbsolutePath), ".ecw", StringComparison.OrdinalIgnoreCase) Then
            Throw New ApplicationException(My.Resources.LesFichersECWNeSontPasSupportésEnCeMoment)
        End If

        If layer.GetSpatialReference.IsUnknown Then
            Throw New ApplicationException(My.Resources.LeRasterSélectionnéeAUneProjectionIndéfinieImpossibleDeContinuer)
        End If
    End Sub
    Private Sub ValidateUI()
        If cboLayers.SelectedItem Is Nothing Then
            Throw New ApplicationException(My.Resources.VousDevezSélectionnerAuMoinsUneCoucheÀTraiter)
        End If
        ' An empty path and a folder that does not exist both give the same message.
        If txtOutput.Text = "" OrElse Not IO.Directory.Exists(txtOutput.Text) Then
            Throw New ApplicationException(My.Resources.VousDevezIndiquerUnCheminPourLaCoucheDeSortie)
        End If
        If SR Is Nothing Then
            Throw New ApplicationException(My.Resources.VousDevezSélectionnerUneProjectionPourContinuer)
        End If
        Dim InputLayer = DirectCast(cboLayers.SelectedItem, RasterLayer)
        ' Compares lower-cased full file paths, folder part included, against the sanitized
        ' lower-cased layer name; e.g. layer "Ortho" matches "...\ortho_1.tif".
        Dim filesName As IEnumerable(Of String) = IO.Directory.GetFiles(txtOutput.Text).Select(Of String)(Function(x) x.ToLower)
        If filesName.Any(Function(x) x.Contains(FeatureClassHelper.FeatureClassHelper.GetValidFeatureClassName(InputLayer.Name.ToLower, False))) Then
            Throw New ApplicationException(My.Resources.DesFichiersAvecLeNomDeLaCoucheÀExporterExisteDéjàDansLeDossierDeSortieLOutilRisqueDÉchouerVoulezVousContinuer)

        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Sub btnOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnOutput.Click
        txtOutput.Text = BrowserDialogs.BrowserDialogs.GetFolderDialog(My.Resources.DossierPourLesRésultats, My.Resources.SélectionnerLeDossierPourLesRésultats, My.Settings.lastTuilesAndroid)
    End Sub

    Private Sub radProjData_Checked(sender As Object, e As RoutedEventArgs) Handles radProjData.Checked
        ' With no active map view, SR keeps its previous value.
        If MapView.Active Is Nothing Then Exit Sub
        SR = MapView.Active.Map.SpatialReference
    End Sub
    Private Sub radProjCustom_Checked(sender As Object, e As RoutedEventArgs) Handles radProjCustom.Checked
        SR = customSR
    End Sub

    Protected Overrides Sub MapChanged(e As ArcGIS.Desktop.Mapping.Events.ActiveMapViewChangedEventArgs)
        MyBase.MapChanged(e)
        ' Makes SR follow the newly active map only while the map projection option is chosen; a
        ' custom projection is left as is.
        If radProjData.IsChecked Then
            radProjData_Checked(Nothing, Nothing)
        End If
    End Sub

    Private Sub btnProj_Click(sender As Object, e As RoutedEventArgs) Handles btnProj.Click
        Dim wnd As New CoordinateSystemAddin.UI.CoordSysDialog
        wnd.ShowDialog()
        customSR = wnd.SpatialReference
        ' A Nothing result from the dialog leaves SR and the radio buttons unchanged.
        If customSR IsNot Nothing Then
            ' Checking the radio goes through radProjCustom_Checked, which copies customSR into
            ' SR.
            radProjCustom.IsChecked = True               'Will call an update of the settings
        End If
    End Sub



    Protected Overrides Async Function ReloadLayers() As Task
        Me.ListOfLayers.Clear()
        Dim connectedLayers As New List(Of RasterLayer)
        ' The flattened list includes layers nested in group layers; disconnected rasters are left
        ' out.
        connectedLayers = MapView.Active.Map.GetLayersAsFlattenedList.OfType(Of RasterLayer)().Where(Function(x) x.ConnectionStatus = ConnectionStatus.Connected).ToList
        Me.ListOfLayers.AddRange(connectedLayers)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ListOfLayers"))
        ' Selects the first layer, or nothing when the map has no connected raster.
        cboLayers.SelectedItem = ListOfLayers.FirstOrDefault
    End Function

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            ValidateUI()
            Dim inputLayer As RasterLayer = cboLayers.SelectedItem

            Await QueuedTask.Run(Sub() ValidateRaster(inputLayer))
            IsEnabled = False
            ' CInt throws InvalidCastException on non-numeric text, which reaches the generic
            ' handler instead of the plain message path.
            Dim height As Integer = CInt(txtHeight.Text)
            Dim width As Integer = CInt(txtWidth.Text)
            Dim outputSR As SpatialReference = SR

            Dim outputFolder As String = txtOutput.Text

            ' Stays Nothing both for the global option and when neither extent radio is checked.
            Dim outputExtent As Envelope = Nothing
            If radGlobal.IsChecked Then
                outputExtent = Nothing
            ElseIf radView.IsChecked Then
                outputExtent = MapView.Active.Extent
            End If

            Dim splitTask As New SplitRasterTask(inputLayer, outputFolder, height, width, outputExtent, outputSR, Me, False)
            Await splitTask.Execute()

            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(My.Resources.OpérationTerminée, Title)
        Catch ex As ApplicationException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, ex.Message, Title)
        Catch ex As OperationCanceledException
            ArcGIS.Desktop.Framework.Dialogs.MessageBox.Show(Me, My.Resources.OpérationInterrompue, Title)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            IsEnabled = True
        End Try
    End Sub


End Class
End Namespace
