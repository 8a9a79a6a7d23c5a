' Tells the user that a newer version exists and opens its download URL from a hyperlink.
Imports LicenseSpring
Imports System.Windows
Imports System.Windows.Navigation

Namespace LanviNia
Public Class WndNewVersion
    Public Sub New(licenseManager As LicenseManager, installationFile As InstallationFile)

        Icon = licenseManager._applicationIcon

        InitializeComponent()

        txtNewVersion.Text = String.Format(Support.Messages.UneNouvelleVersionDe0EstDisponible1, licenseManager._applicationName, installationFile.Version)
        ' The Uri constructor throws if installationFile.Url is not a valid absolute URI.
        lnkDownload.NavigateUri = New Uri(installationFile.Url)

    End Sub

    Private Sub BtnExit_OnClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub LnkDownload_OnRequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Dim ps = New ProcessStartInfo(lnkDownload.NavigateUri.ToString())
        ' Shell execution hands the URL to the system's default handler instead of treating it as
        ' an executable path.
        ps.UseShellExecute = True
        Dim reference As Process = Process.Start(ps)
    End Sub
End Class
End Namespace
