Imports System.Windows
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace PortailVALVOBEX
''' <summary>
''' Portal configuration: the category and sector that the basemaps sent to the portal are filed
''' under (the portal's own lists, when its account has categories and sectors), kept in the
''' settings; none means the portal's default.
''' </summary>
Public Class WndPortailVALVOBEXConfiguration
    Inherits CustomProWindow

    ''' <summary>The category chosen for the basemaps sent to the portal; Nothing for none.</summary>
    Public Shared ReadOnly Property CategoryID As Integer?
        Get
            Return If(My.Settings.portailCategoryID = 0, CType(Nothing, Integer?), My.Settings.portailCategoryID)
        End Get
    End Property

    Public Shared ReadOnly Property SectorID As Integer?
        Get
            Return If(My.Settings.portailSectorID = 0, CType(Nothing, Integer?), My.Settings.portailSectorID)
        End Get
    End Property

    Private Shared ReadOnly NoChoice As New PortailVALVOBEXManager.Category(0, "")

    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Await LoadAsync()
    End Sub

    ''' <summary>Lists the portal's categories and sectors, the saved ones chosen; an account without them can choose none.</summary>
    Public Async Function LoadAsync() As Task
        IsEnabled = False
        Try
            txtAccount.Text = $"{My.Resources.Portail} : {My.Settings.portailVALVOBEXUsername} ({PortailVALVOBEXManager.Host})"
            Dim token = Await PortailVALVOBEXManager.GetAccessToken()
            Dim categories As New List(Of Object) From {NoChoice}
            Dim sectors As New List(Of Object) From {NoChoice}
            If Await PortailVALVOBEXManager.IsCategoriesSectorsActive(token) Then
                categories.AddRange(Await PortailVALVOBEXManager.GetCategories(token))
                sectors.AddRange((Await PortailVALVOBEXManager.GetSectors(token)).Select(Function(s) New PortailVALVOBEXManager.Category(s.ID, s.Name)))
            End If
            cboCategory.ItemsSource = categories
            cboSector.ItemsSource = sectors
            cboCategory.SelectedItem = categories.Cast(Of PortailVALVOBEXManager.Category).FirstOrDefault(Function(c) c.ID = My.Settings.portailCategoryID)
            cboSector.SelectedItem = sectors.Cast(Of PortailVALVOBEXManager.Category).FirstOrDefault(Function(c) c.ID = My.Settings.portailSectorID)
            IsEnabled = True
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title)
            Close()
        End Try
    End Function

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        My.Settings.portailCategoryID = If(CType(cboCategory.SelectedItem, PortailVALVOBEXManager.Category)?.ID, 0)
        My.Settings.portailSectorID = If(CType(cboSector.SelectedItem, PortailVALVOBEXManager.Category)?.ID, 0)
        My.Settings.Save()
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

End Class
End Namespace
