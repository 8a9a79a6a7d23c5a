Imports System.Windows
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace PortailVALVOBEX
''' <summary>
''' Management of the portal's basemaps: the account's basemaps with their status, date, size,
''' category and sector; the selected ones deleted from the portal once the user agrees.
''' </summary>
Public Class WndManagePortailVALVOBEXBasemaps
    Inherits CustomProWindow

    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Await RunAsync(AddressOf LoadAsync)
    End Sub

    Private Async Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefresh.Click
        Await RunAsync(AddressOf LoadAsync)
    End Sub

    Private Async Sub BtnDelete_Click(sender As Object, e As RoutedEventArgs) Handles BtnDelete.Click
        Await RunAsync(Function() DeleteAsync(dgBasemaps.SelectedItems.Cast(Of PortailVALVOBEXManager.Basemap).ToList()))
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    ''' <summary>The basemaps shown, by name.</summary>
    Public ReadOnly Property Basemaps As List(Of PortailVALVOBEXManager.Basemap)
        Get
            Return If(TryCast(dgBasemaps.ItemsSource, List(Of PortailVALVOBEXManager.Basemap)), New List(Of PortailVALVOBEXManager.Basemap))
        End Get
    End Property

    Public Async Function LoadAsync() As Task
        Dim token = Await PortailVALVOBEXManager.GetAccessToken()
        dgBasemaps.ItemsSource = (Await PortailVALVOBEXManager.GetBasemaps(token)).OrderBy(Function(b) b.name).ToList()
    End Function

    ''' <summary>Deletes the basemaps from the portal after asking, then lists what is left.</summary>
    Public Async Function DeleteAsync(basemaps As List(Of PortailVALVOBEXManager.Basemap)) As Task
        If basemaps.Count = 0 Then Return
        Dim question = If(basemaps.Count = 1, My.Resources.LeFondDeCarteSuivantVaÊtreSuppriméContinuer, My.Resources.LesFondsDeCarteSuivantsVontÊtreSupprimésContinuer)
        If MessageBox.Show(Me, question & vbNewLine & String.Join(vbNewLine, basemaps.Select(Function(b) b.name)), Title, MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then Return
        Dim token = Await PortailVALVOBEXManager.GetAccessToken()
        For Each basemap In basemaps
            Await PortailVALVOBEXManager.DeleteBasemap(token, basemap.name)
        Next
        Await LoadAsync()
    End Function

    ''' <summary>A refused call or an unreachable portal is told to the user.</summary>
    Private Async Function RunAsync(job As Func(Of Task)) As Task
        IsEnabled = False
        Try
            Await job()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title)
        Catch ex As Net.Http.HttpRequestException
            MessageBox.Show(Me, My.Resources.ImpossibleDeSeConnecterAuPortail, Title)
        Finally
            IsEnabled = True
        End Try
    End Function

End Class
End Namespace
