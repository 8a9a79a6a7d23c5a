Imports System.Windows
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace PortailVALVOBEX
''' <summary>
''' Export of a basemap to the portal: a basemap (or image tiles) file made before, sent to the
''' account's folder of the file server and handed to the portal to process, under the category and
''' sector of the portal configuration. A name the portal already has is refused.
''' </summary>
Public Class WndExportBasemapToPortail
    Inherits CustomProWindow

    Private Sub btnFile_Click(sender As Object, e As RoutedEventArgs) Handles btnFile.Click
        Dim files = BrowserDialogs.BrowserDialogs.GetGenericLoadFileDialog(My.Resources.FichierBasemap, New List(Of String) From {".basemap", ".tiles"}, IO.Path.GetDirectoryName(txtFile.Text), My.Resources.SélectionnezUnFichierBasemap, False)
        If files IsNot Nothing AndAlso files.Count > 0 Then txtFile.Text = files(0)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            Await RunAsync()
            MessageBox.Show(Me, My.Resources.OpérationTerminée, Title)
            Close()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title)
        Catch ex As OperationCanceledException
            MessageBox.Show(Me, My.Resources.OpérationInterrompue, Title)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            IsEnabled = True
        End Try
    End Sub

    Public Async Function RunAsync() As Task
        If Not IO.File.Exists(txtFile.Text) Then Throw New ApplicationException(My.Resources.SélectionnezUnFichierBasemap)
        IsEnabled = False
        Await SendToPortalAsync(txtFile.Text, FTPManager.FileType.GsflogMap, Me)
    End Function

    ''' <summary>
    ''' Sends a basemap or tiles file to the portal (upload, then processing), unless the portal
    ''' already has a basemap of that name that is not in error.
    ''' </summary>
    Public Shared Async Function SendToPortalAsync(filePath As String, fileType As FTPManager.FileType, callerWindow As Window) As Task
        Dim token = Await PortailVALVOBEXManager.GetAccessToken()
        Dim name = IO.Path.GetFileNameWithoutExtension(filePath)
        Dim basemaps = Await PortailVALVOBEXManager.GetBasemaps(token)
        If basemaps.Any(Function(b) b.status <> PortailVALVOBEXManager.BasemapStatus.Error AndAlso String.Equals(b.name, name, StringComparison.OrdinalIgnoreCase)) Then
            Throw New ApplicationException(My.Resources.UneCarteDuMêmeNomExisteDéjàSurLeCloud)
        End If
        Dim pwd = Await PortailVALVOBEXManager.GetPWD(token)
        Await New UploadTilesTask(filePath, fileType, pwd, callerWindow).Execute()
    End Function

End Class
End Namespace
