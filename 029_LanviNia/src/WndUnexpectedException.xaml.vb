' Shows a modal report of an unhandled exception and lets the user email it. The constructor is
' private, so callers go through the shared Show method, which blocks until the window closes.
' CreateExceptionMessage builds the same text for both the details box and the email body.
Imports System.ComponentModel
Imports System.Runtime.ExceptionServices
Imports System.Windows
Imports System.Windows.Controls

Namespace LanviNia
Partial Public Class WndUnexpectedException

    Private ReadOnly _licenseManager As LicenseManager
    Private _exception As Exception

    Private Sub New(licenseManager As LicenseManager, exception As Exception)
        InitializeComponent()
        _licenseManager = licenseManager
        _exception = exception
        ' CreateExceptionMessage reads _licenseManager, so the assignment above must come first.
        txtDetails.Text = CreateExceptionMessage(exception)
        Icon = licenseManager._applicationIcon
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub btnSendErrorReport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnSendErrorReport.Click
        ' Argument {1} fills the subject with the application name. Argument {0} fills the body
        ' with the report, where each CRLF is replaced by %0A so the mail client keeps the line
        ' breaks.
        Dim proc As Process = Process.Start(String.Format("mailto:contact@product.example?subject=Error report for software : {1}&body=Here is the error message that I retrieved :%0A%0A{0}",
                                                        CreateExceptionMessage(_exception).Replace(vbCrLf, "%0A"),
                                                        _licenseManager._applicationName.Replace(vbCrLf, "%0A")))
    End Sub

    Public Shared Sub Show(ByVal licenseManager As LicenseManager, ByVal exception As Exception)
        Dim wnd As New WndUnexpectedException(licenseManager, exception)
        Dim d = wnd.ShowDialog()
    End Sub

    Private Function CreateExceptionMessage(exception As Exception) As String
        Dim message As String = ""
        ' The report layout is name and version lines, a blank line, the exception type, the
        ' message, and then the stack trace. VB's & treats a Nothing StackTrace as an empty
        ' string.
        message &= _licenseManager._applicationName & vbCrLf & _licenseManager._applicationVersion & vbCrLf
        message &= vbCrLf
        message &= exception.GetType().ToString() & vbCrLf
        message &= exception.Message & vbCrLf
        message &= exception.StackTrace
        Return message
    End Function

End Class
End Namespace
