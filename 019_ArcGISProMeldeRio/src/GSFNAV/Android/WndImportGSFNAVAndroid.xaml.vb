Imports System.Windows
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace GSFNAV.Android
''' <summary>
''' Import of a handheld (Android) layer: a .geogsf file (chosen, or dropped on the window) written
''' into a new layer of a geodatabase, named after the file's layer unless another name is given;
''' the photos and audio recordings its features name copied from their folders when given.
''' </summary>
Public Class WndImportGSFNAVAndroid
    Inherits WpfHelpers.LayerWindow
    Implements IDragDropHandler

    Protected Overrides Function ReloadLayers() As Task
        If txtOutputLocation.Text = "" Then txtOutputLocation.Text = DefaultOutputLocation()
        Return Task.CompletedTask
    End Function

    ''' <summary>A .geogsf file dropped on the window is the one to import.</summary>
    Public Sub OnPathDrop(paths As List(Of String)) Implements IDragDropHandler.OnPathDrop
        Dim geogsf = paths.FirstOrDefault(Function(p) IO.Path.GetExtension(p).ToLowerInvariant() = ".geogsf")
        If geogsf IsNot Nothing Then txtFile.Text = geogsf
    End Sub

    Private Sub btnFile_Click(sender As Object, e As RoutedEventArgs) Handles btnFile.Click
        Dim files = BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.FichiersGeogsfGeogsf, New List(Of String) From {".geogsf"}, "", My.Resources.SélectionnerUnGeogsf, False)
        If files IsNot Nothing AndAlso files.Count > 0 Then txtFile.Text = files(0)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Await RunAsync()
    End Sub

    ''' <summary>Runs the import with the window's choices; the outcome is told to the user.</summary>
    Public Function RunAsync() As Task
        Return RunJobAsync(Async Function()
            If String.IsNullOrWhiteSpace(txtFile.Text) Then Throw New ApplicationException(My.Resources.VousDevezSpécifierLeFichierGeogsfÀImporter)
            If Not IO.File.Exists(txtFile.Text) Then Throw New ApplicationException(My.Resources.ImpossibleDeTrouverLeFichierGeogsfSpécifié)
            Dim outputName = txtOutputName.Text
            If String.IsNullOrWhiteSpace(outputName) AndAlso AndroidGeogsfManager.IsGeogsfFromAndroid(txtFile.Text) Then
                Dim table = Await AndroidGeogsfManager.GetDataTable(txtFile.Text)
                If table.Rows.Count > 0 Then outputName = AndroidGeogsfManager.GetOutputName(table)
            End If
            Dim parameters As New ImportAndroidTaskFileParameters(txtFile.Text, txtPhotos.Text, txtAudio.Text, txtPhotoAudioOutput.Text)
            IsEnabled = False
            Dim import As New ImportAndroidTask(parameters, outputName, txtOutputLocation.Text, Me)
            Await import.Execute()
            MessageBox.Show(Me, My.Resources.OpérationTerminée & If(import.Errors.Count = 0, "", vbNewLine & My.Resources.ImpossibleDeTrouverLesFichiersSuivants & vbNewLine & String.Join(vbNewLine, import.Errors)), Title)
        End Function)
    End Function

End Class
End Namespace
