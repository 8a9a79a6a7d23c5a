' WPF about window that shows the add-in version, the build date and the current license state.
' The constructor fills the labels and then calls RefreshLicenseControls. The deactivate handler
' calls RefreshLicenseControls again after a successful deactivation. Every license query goes
' through LicenseManager.Instance("MeldeRioPro").
Imports System.ApplicationException
Imports System.Windows
Imports System.Windows.Input
Imports ArcGISPro_MeldeRio.Exceptions
Imports LanviNia


Public Class WndAbout


    Public Sub New()


        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        lblVersion.Content = ModuleMeldeRio.Version

        ' Parse the build date using the InvariantCulture.
        Dim compiledOn As DateTime
        ' The invariant culture keeps the parse independent of the user's regional settings. If
        ' the resource text does not parse, lblDate keeps the content it already had.
        If DateTime.TryParse(My.Resources._Date, Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, compiledOn) Then
            lblDate.Content = compiledOn.ToLongDateString
        End If

        RefreshLicenseControls()
    End Sub

    Private Sub RefreshLicenseControls()
        ' The choice of grid depends only on the fallback license.
        If LicenseManager.Instance("MeldeRioPro").FallbackLicenseIsValid Then
            gridFallbackLicense.Visibility = Windows.Visibility.Visible
            gridLicense.Visibility = Windows.Visibility.Collapsed
        Else
            gridLicense.Visibility = Windows.Visibility.Visible
            gridFallbackLicense.Visibility = Windows.Visibility.Collapsed
        End If

        ' The online license is checked first. If both licenses are valid, the fallback grid is
        ' shown while the online fields are filled and only the deactivate button is visible.
        If LicenseManager.Instance("MeldeRioPro").OnlineLicenseIsValid Then
            txtLicenseNumber.Text = LicenseManager.Instance("MeldeRioPro").Key
            lblRemainingActivations.Content = (LicenseManager.Instance("MeldeRioPro").MaxActivations - LicenseManager.Instance("").TimesActivated).ToString
            btnDeactivateLicense.Visibility = Windows.Visibility.Visible
            btnRegisterLicense.Visibility = Windows.Visibility.Collapsed
        ElseIf LicenseManager.Instance("MeldeRioPro").FallbackLicenseIsValid Then
            txtProductNumberFallback.Text = LicenseManager.Instance("MeldeRioPro").FallbackLicenseProductNumber
            txtLicenseNumberFallback.Text = LicenseManager.Instance("MeldeRioPro").FallbackLicenseKey
            btnDeactivateLicense.Visibility = Windows.Visibility.Collapsed
            btnRegisterLicense.Visibility = Windows.Visibility.Collapsed
        Else
            ' Neither license is valid, so the window shows the unregistered text, clears the
            ' activation count and offers registration.
            txtLicenseNumber.Text = "Non-enregistré."
            lblRemainingActivations.Content = ""
            btnRegisterLicense.Visibility = Windows.Visibility.Visible
            btnDeactivateLicense.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnWebSite(sender As Object, e As Windows.RoutedEventArgs)

        ' With UseShellExecute set, the operating system opens the address in the default browser
        ' instead of treating it as an executable.
        Process.Start(New ProcessStartInfo("https://www.outilsweb.example") With {.UseShellExecute = True})
    End Sub

    Private Sub btnEmail(sender As Object, e As Windows.RoutedEventArgs)

        ' The mailto address opens in the default mail client through the shell.
        Process.Start(New ProcessStartInfo("mailto:info@outilsweb.example?subject=Outils%20Pro") With {.UseShellExecute = True})
    End Sub

    Private Sub btnExit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub BtnRegisterLicense_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnRegisterLicense.Click
        ' The window closes before validation runs, so its controls are not refreshed afterwards.
        Me.Close()
        LicenseManager.Instance("MeldeRioPro").ValidateLicense()
    End Sub

    Private Sub BtnDeactivateLicense_OnClick(sender As Object, e As Windows.RoutedEventArgs)
        Try
            ' The Finally block restores the cursor on every path. An ApplicationException becomes
            ' an information message, and any other exception goes to WndUnexpectedException.
            ' RefreshLicenseControls runs only after a successful deactivation.
            Mouse.OverrideCursor = Cursors.Wait

            LicenseManager.Instance("MeldeRioPro").DeactivateLicense()
            Windows.MessageBox.Show(Me, "La licence a été désactivée.", Me.Title,
                                    MessageBoxButton.OK, MessageBoxImage.Information)
            RefreshLicenseControls()
        Catch ex As ApplicationException
            Windows.MessageBox.Show(Me, ex.Message, Me.Title,
                                    MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

End Class
