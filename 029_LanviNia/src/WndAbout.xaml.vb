' Shows an About window for a product. The constructor fills in the logo, name, version and a
' culture-formatted date, then refreshes the license panel and starts a background check for a
' newer version. The license panel is driven entirely by the LicenseManager passed in. That
' manager is kept in a field so the online-license button can register a license and redraw the
' same panel afterwards. The version check runs on a worker thread and, whether it finds a
' version, finds none or throws, always ends by hiding the progress bar.
Imports System.Windows
Imports LicenseSpring
Imports LicenseSpring.API
Imports System.Windows.Media
Imports System.Web
Imports Support

Namespace LanviNia
Public Class WndAbout
    Private ReadOnly pProductName As String
    Private pLicenseManager As LicenseManager

    ''' <summary>
    ''' When cultureInfoOverride is Nothing, the current culture is used; the override affects only
    ''' the date label.
    ''' </summary>
    Public Sub New(productName As String, version As String, productDate As Date, logo As ImageSource, licenseManager As LicenseManager, Optional cultureInfoOverride As System.Globalization.CultureInfo = Nothing)
        MyBase.New
        pProductName = productName
        pLicenseManager = licenseManager
        ' Spaces in the product name are replaced by Messages.Espace before it is appended to the
        ' title prefix.
        Title = Messages.ÀProposDe & productName.Replace(Chr(32), Messages.Espace)
        InitializeComponent()

        imgLogo.Source = logo
        lblProductName.Text = pProductName
        lblVersion.Content = version


        Dim printCurrentCulture As System.Globalization.CultureInfo = If(cultureInfoOverride, System.Globalization.CultureInfo.CurrentCulture)

        ' This takes the culture's first long-date ("D") pattern that contains neither of the two
        ' listed substrings. If none qualify, FirstOrDefault yields Nothing and the fixed pattern
        ' is used. Formatting with the same culture keeps day and month names consistent with the
        ' chosen pattern.
        lblDate.Content = productDate.ToString(If(printCurrentCulture.DateTimeFormat.GetAllDateTimePatterns("D"c).FirstOrDefault(Function(f As String)
                                                                                                                                     Return Not f.Contains("øg") AndAlso
                                                                                                                                            Not f.Contains("ðg")
                                                                                                                                 End Function), "dddd dd MMMM yyyy"), printCurrentCulture)

        UpdateLicensePanel()

        CheckNewVersion()


    End Sub

    ''' <summary>
    ''' A valid fallback license wins over an online one. With neither, the online grid is still
    ''' shown, but with an empty key and the "none" message.
    ''' </summary>
    Private Sub UpdateLicensePanel()
        If pLicenseManager.FallbackLicenseIsValid() Then
            gridOnlineLicense.Visibility = Visibility.Collapsed
            gridFallbackLicense.Visibility = Visibility.Visible
            txtProductNumber.Text = pLicenseManager.FallbackLicenseProductNumber
            txtLicenseNumber.Text = pLicenseManager.FallbackLicenseKey
        ElseIf pLicenseManager.OnlineLicenseExists() Then
            gridOnlineLicense.Visibility = Visibility.Visible
            gridFallbackLicense.Visibility = Visibility.Collapsed
            txtOnlineLicenseNumber.Text = pLicenseManager.Key
            ' If the online license is not a trial, not perpetual and not time-limited, the info
            ' label keeps whatever content it had before.
            If pLicenseManager.OnlineLicenseIsTrial() Then
                Dim iDaysRemain = pLicenseManager.OnlineLicenseTrialDaysRemaining()
                ' This adds the plural suffix only above one day: 2 days gives "s", while 1 or 0
                ' gives "".
                lblOnlineLicenseInfo.Content = String.Format(Messages.Évaluation0Jour1Restant1, iDaysRemain, If(iDaysRemain > 1, "s", ""))
            ElseIf pLicenseManager.OnlineLicenseIsPerpetual() Then
                lblOnlineLicenseInfo.Content = Messages.Perpétuelle
            ElseIf pLicenseManager.OnlineLicenseIsTimeLimited() Then
                If pLicenseManager.OnlineLicenseIsExpired() Then
                    lblOnlineLicenseInfo.Content = Messages.Expirée
                Else
                    ' If the expiry date is Nothing, the null-conditional call yields Nothing,
                    ' which formats as empty text, so only the Expiration prefix shows.
                    lblOnlineLicenseInfo.Content = Messages.Expiration & String.Format("{0}", pLicenseManager.OnlineLicenseExpiryDate()?.ToString("yyyy-MM-dd HH:mm"))
                End If
            End If
        Else
            gridOnlineLicense.Visibility = Visibility.Visible
            gridFallbackLicense.Visibility = Visibility.Collapsed
            txtOnlineLicenseNumber.Text = ""
            lblOnlineLicenseInfo.Content = Messages.Aucune
        End If
    End Sub


    ''' <summary>
    ''' The Await resumes on the WPF UI context, so the visibility changes after it run on the
    ''' dispatcher thread. Any failure is handled like "no new version".
    ''' </summary>
    Private Async Sub CheckNewVersion()
        Try
            Dim v = Await Task.Run(Function() pLicenseManager.GetNewVersionAvailable())
            If v IsNot Nothing Then
                btnNewVersion.Visibility = Visibility.Visible
                ' The handler captures v and opens its SourcePath through the shell.
                AddHandler btnNewVersion.Click, Sub(sender As Object, e As RoutedEventArgs)
                                                    Dim startInfo As New ProcessStartInfo(v.SourcePath) With {
                                                        .UseShellExecute = True
                                                    }
                                                    Dim proc = Process.Start(startInfo)
                                                End Sub
                txtNoNewVersion.Visibility = Visibility.Collapsed
            Else
                btnNewVersion.Visibility = Visibility.Collapsed
                txtNoNewVersion.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            btnNewVersion.Visibility = Visibility.Collapsed
            txtNoNewVersion.Visibility = Visibility.Visible
        Finally
            ProgressBar.Visibility = Visibility.Collapsed
        End Try
    End Sub

#Region "Boutons"

    Private Sub btnWebSite(sender As Object, e As RoutedEventArgs)
        Dim startInfo As New ProcessStartInfo(Messages.AdresseWebSite) With {
            .UseShellExecute = True
        }
        Dim proc = Process.Start(startInfo)

    End Sub


    Private Sub btnEmail(sender As Object, e As RoutedEventArgs)
        ' This builds a mailto target from the product name, with spaces replaced and then
        ' URL-path-encoded.
        Dim startInfo As New ProcessStartInfo(Messages.Protocole_mailto & HttpUtility.UrlPathEncode(pProductName.Replace(Chr(32), Messages.Espace))) With {
            .UseShellExecute = True
        }
        Dim proc = Process.Start(startInfo)
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

#End Region

    Private Sub BtnModifyOnlineLicense_OnClick(sender As Object, e As RoutedEventArgs)
        Dim x = pLicenseManager.RegisterLicense()
        ' The panel is redrawn so the result of registration shows immediately.
        UpdateLicensePanel()
    End Sub
End Class

End Namespace
