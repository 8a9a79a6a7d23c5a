Imports System.Windows
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace GSFNAV.Windows
''' <summary>
''' Windows handheld map: the map's point, line and polygon layers (each with its label field,
''' scale and display priority) exported into a copy of the template mobile cache of the map's
''' spatial reference, as a project folder named after the map.
''' </summary>
Public Class WndExportGSFNAVWindows
    Inherits WpfHelpers.LayerWindow

    Public Property LayerEntries As New List(Of GSFNAVWindowsLayerEntry)

    Public ReadOnly Property ScaleEntries As List(Of ScaleEntry) = GSFNAVWindows.ScaleEntries

    Public ReadOnly Property PriorityEntries As List(Of PriorityEntry) = GSFNAVWindows.PriorityEntries

    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub

    Protected Overrides Async Function ReloadLayers() As Task
        Dim map = MapView.Active.Map
        LayerEntries = Await QueuedTask.Run(Function() GSFNAVWindows.GenerateLayerEntries(map.GetLayersAsFlattenedList(), Me))
        lstLayers.ItemsSource = LayerEntries
        If txtName.Text = "" Then txtName.Text = map.Name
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
            If String.IsNullOrWhiteSpace(txtName.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeNomDeLaCarte)
            Dim map = MapView.Active.Map
            Dim extent = Await QueuedTask.Run(Function() map.CalculateFullExtent())
            IsEnabled = False
            Await New ExportGSFNAVWindowsTask(LayerEntries, txtOutput.Text, txtName.Text, chkSelection.IsChecked = True, map.SpatialReference, extent, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
