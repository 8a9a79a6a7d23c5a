Imports System.Collections.ObjectModel
Imports System.Windows
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace Garmin
''' <summary>
''' Transfer of Garmin IMG maps to a GPS: the chosen (or dropped) .img files copied over MTP into the
''' Garmin folder of the chosen storage of the device.
''' </summary>
Public Class WndTransferImg
    Inherits WpfHelpers.LayerWindow
    Implements IDragDropHandler

    ''' <summary>The folder of a Garmin storage that holds its maps.</summary>
    Public Const GARMIN_FOLDER_NAME As String = "Garmin"

    Public ReadOnly Property Files As New ObservableCollection(Of String)

    Protected Overrides Function ReloadLayers() As Task
        Return Task.CompletedTask
    End Function

    ''' <summary>The devices are listed when the window opens, with or without a map.</summary>
    Private Async Sub WndTransferImg_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        lstFiles.ItemsSource = Files
        Await RefreshDrivesAsync()
    End Sub

    ''' <summary>The storages of the connected devices; the first is chosen.</summary>
    Public Async Function RefreshDrivesAsync() As Task
        Try
            Dim drives = Await MTP.MTP.GetListOfDrives()
            drives.Sort(New MTP.MtpDriveComparer())
            cboMtpDrives.ItemsSource = drives
            cboMtpDrives.SelectedItem = drives.FirstOrDefault()
        Catch ex As Exception
            MessageBox.Show(Me, My.Resources.ImpossibleDeListerLesAppareilsMTP, Title)
        End Try
    End Function

    ''' <summary>The .img files dropped on the window join the list.</summary>
    Public Sub OnPathDrop(paths As List(Of String)) Implements IDragDropHandler.OnPathDrop
        AddFiles(paths)
    End Sub

    Private Sub AddFiles(paths As IEnumerable(Of String))
        For Each p In paths.Where(Function(f) IO.Path.GetExtension(f).ToLowerInvariant() = ".img")
            If Not Files.Contains(p) Then Files.Add(p)
        Next
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        AddFiles(BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.FichiersImgGarmin, New List(Of String) From {".img"}, "", My.Resources.SélectionnerImg, True))
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        If lstFiles.SelectedItem IsNot Nothing Then Files.Remove(CStr(lstFiles.SelectedItem))
    End Sub

    Private Async Sub btnRefreshDrives_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshDrives.Click
        Await RefreshDrivesAsync()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the transfer with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            If Files.Count = 0 Then Throw New ApplicationException(My.Resources.VousDevezChoisirAuMoinsUnFichierImgGarminÀTransférer)
            Dim drive = TryCast(cboMtpDrives.SelectedItem, MTP.MtpDrive)
            If drive Is Nothing Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLaCarteMémoirePourTransférerLesFichiers)
            IsEnabled = False
            Await New AndroidMtpTransferTask(drive, GARMIN_FOLDER_NAME, Files, Me).Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
        End Function)
    End Function

End Class
End Namespace
