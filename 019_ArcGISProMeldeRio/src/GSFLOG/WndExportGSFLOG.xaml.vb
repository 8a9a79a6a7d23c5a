Imports System.Collections.ObjectModel
Imports System.Windows
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FieldBasemap
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace GSFLOG
''' <summary>
''' Basemap: the chosen layers written as vector tiles into a .basemap file in the local copies'
''' folder, then (unless local only) sent to the portal for the field program (the basemap or the
''' DALNOREL Mobile Pro map, as the window was opened for).
''' </summary>
Public Class WndExportGSFLOG
    Inherits WpfHelpers.LayerWindow

    Public ReadOnly Property FileType As PortailVALVOBEX.FTPManager.FileType

    Public ReadOnly Property ListOfLayers As New ObservableCollection(Of AndroidLayer)

    Public Sub New(fileType As PortailVALVOBEX.FTPManager.FileType)
        InitializeComponent()
        Me.FileType = fileType
    End Sub

    Protected Overrides Async Function ReloadLayers() As Task
        Await AndroidLayer.ReloadAndroidLayers(ListOfLayers, Nothing)
        lstLayers.ItemsSource = ListOfLayers
        If txtName.Text = "" Then txtName.Text = MapView.Active.Map.Name
    End Function

    Private Sub btnOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnOutput.Click
        Dim folder = BrowserDialogs.BrowserDialogs.GetFolderDialog(My.Resources.SélectionnezLeDossierDExportation, My.Resources.SélectionnezLeDossierDExportation, txtOutput.Text)
        If folder <> "" Then txtOutput.Text = folder
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the export with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            Dim layers = ListOfLayers.Where(Function(l) l.IsExported).ToList()
            If layers.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezSpécifierAuMoinsUneCoucheÀExporter)
            If String.IsNullOrWhiteSpace(txtName.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCarte)
            Dim settings As New FieldBasemapManager.FieldBasemapSettings With {.KeepLocalCopy = True, .LocalCopyPath = txtOutput.Text}
            IsEnabled = False
            Dim export As New ExportGSFLOGTask(txtName.Text, txtOutput.Text, layers, settings, chkSelection.IsChecked = True, Me, MapView.Active.Map, chkLocalOnly.IsChecked = True) With {
                .UseHighPrecision = chkHighPrecision.IsChecked = True}
            Await export.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
