' Turns clicks on two buttons into one event that tells listeners which license type was picked,
' Online or ProductNumber.
Imports System.Windows.Controls

Namespace LanviNia
Public Class UscLicenseChoice
    Inherits UserControl

    ''' <summary>
    ''' Each click raises a new event with Me as sender and the chosen type in the args; the control
    ''' keeps no selection itself.
    ''' </summary>
    Public Event OnChoiceSelected As EventHandler(Of ChoiceSelectedEventArgs)

    Private Sub BtnNewLicense_OnClick(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnChoiceSelected(Me, New ChoiceSelectedEventArgs(LicenseManager.LicenseType.Online))
    End Sub

    Private Sub BtnFallbackLicense_OnClick(sender As Object, e As Windows.RoutedEventArgs)
        RaiseEvent OnChoiceSelected(Me, New ChoiceSelectedEventArgs(LicenseManager.LicenseType.ProductNumber))
    End Sub

    Public Class ChoiceSelectedEventArgs
        Inherits EventArgs

        Public Sub New(licenseType As LicenseManager.LicenseType)
            Me.LicenseType = licenseType
        End Sub

        ''' <summary>
        ''' Set once in the constructor and read-only afterwards.
        ''' </summary>
        Public ReadOnly Property LicenseType As LicenseManager.LicenseType
    End Class
End Class
End Namespace
