Imports ArcGIS.Desktop.Framework.Controls
Imports System.Windows

Partial Public Class InputBoxDialog
    Inherits CustomProWindow
    ''' <summary>
    ''' Starts True so any close other than OK, including the title-bar close, counts as cancelled.
    ''' </summary>
    Public Property IsCancelled As Boolean = True

    Private Sub Btn_OK_Click(sender As Object, e As RoutedEventArgs) Handles Btn_OK.Click
        IsCancelled = False
        Me.Close()
    End Sub

    Private Sub Btn_Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Enter then triggers OK and Escape triggers Cancel.
    ''' </summary>
    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '' Put cursor in the text box on loading
        Txt_Input.Focus()
        '' Make OK button the default button
        Btn_OK.IsDefault = True

        '' Make cancel button the close button
        Btn_Cancel.IsCancel = True
    End Sub
End Class
