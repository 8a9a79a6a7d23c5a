' Shows a modal WPF dialog with an exception's display text, and can open the default mail handler
' with that text as the message body. The constructor is private, so Show is the only way to open
' it. Show opens it only when the exception's or its inner exception's stack trace contains
' "ArcGISPro_MeldeRio"; any other exception returns without a dialog.
Imports System.Windows
Imports ArcGIS.Desktop.Framework.Controls
Imports ArcGISPro_MeldeRio.FileHelper

Namespace Exceptions
Public Class WndUnexpectedException

    ''' <summary>
    ''' Kept so the report handler can rebuild the same text the dialog shows.
    ''' </summary>
    Private _exception As Exception

    Private Sub New(exception As Exception)
        InitializeComponent()
        _exception = exception
        Me.txtDetails.Text = ExceptionManager.GetExceptionDisplayString(exception)
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnSendErrorReport_Click(sender As Object, e As RoutedEventArgs) Handles btnSendErrorReport.Click


        ' The body is escaped, so '&', '#', '%' and line breaks (%0D%0A) survive in the mail body.
        Dim processInfo = New ProcessStartInfo(String.Format("mailto:support@helpdesk.example?subject=MeldeRio_ArcGisPro : Rapport d'erreur&body={0}", Uri.EscapeDataString(ExceptionManager.GetExceptionDisplayString(_exception))))

        processInfo.WorkingDirectory = File.TempFolderPath
        ' The shell must be used so the mailto URI goes to the registered mail handler rather than
        ' being run as a program.
        processInfo.UseShellExecute = True
        System.Diagnostics.Process.Start(processInfo)
    End Sub

    Public Shared Sub Show(ex As Exception, callerWindow As Window, Optional s As Object = Nothing)
        If (ex.StackTrace IsNot Nothing AndAlso ex.StackTrace.Contains("ArcGISPro_MeldeRio")) OrElse
           (ex.InnerException IsNot Nothing AndAlso ex.InnerException.StackTrace IsNot Nothing AndAlso ex.InnerException.StackTrace.Contains("ArcGISPro_MeldeRio")) Then

            Dim errorWindow As New WndUnexpectedException(ex)
            ' Setting Owner keeps the dialog above the calling window; ShowDialog then blocks
            ' until it closes.
            errorWindow.Owner = callerWindow
            errorWindow.ShowDialog()
        End If

    End Sub


End Class
End Namespace
