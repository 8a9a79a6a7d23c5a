Imports System.IO
Imports System.Windows.Controls
Imports Support

Namespace LanviNia
Partial Public Class UscFallbackLicense
    Inherits System.Windows.Controls.UserControl
    Implements IRegisterLicense

    Private ReadOnly m_licenseManager As LicenseManager

    ''' <summary>
    ''' The constructor reads the product number from the fallback checker, so that checker must
    ''' exist when this control is created.
    ''' </summary>
    Public Sub New(licenseManager As LicenseManager)
        Me.m_licenseManager = licenseManager
        InitializeComponent()

        txtNumeroProduit.Text = licenseManager.LicenseFallback().GetComputerName()
    End Sub

    Public Sub RegisterLicense() Implements IRegisterLicense.RegisterLicense
        If Not Directory.Exists(Me.m_licenseManager.GetDataFolder()) Then
            Dim di As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(Me.m_licenseManager.GetDataFolder())
        End If

        ' Dashes are removed before saving, so "ABCD-1234" is stored as "ABCD1234". A False result
        ' from SaveKey is raised as an ApplicationException.
        If Not Me.m_licenseManager.LicenseFallback().SaveKey(txtNumeroLicense.Text.Replace("-", "")) Then
            Throw New ApplicationException(Messages.ErreurMauvaisNuméroDeLicence)
        End If
    End Sub

End Class
End Namespace
