Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports LanviNia
Imports Xunit

''' <summary>
''' The licence manager against the licence server's stand-in, which refuses every activation:
''' nothing passes the check, and each query answers for a refused licence.
''' </summary>
Public Class LicensingTests

    Private Shared Function Initialized(name As String) As LicenseManager
        Dim manager = LicenseManager.Instance(name)
        manager.Initialize("product", "YOUR_LICENSE_PRODUCT_KEY", name, "1.0.0.0", CType(Nothing, ImageSource))
        Return manager
    End Function

    <Fact>
    Public Sub Validate_BeforeInitialize_Throws_After_RefusesAndOpensTheRegisterWindow()
        ' Clears the list of shown windows and the OnShown callback left by an earlier test, so
        ' that Assert.Single below counts only the windows this test opens.
        Windows.Reset()
        Dim manager = LicenseManager.Instance("LanviNiaTests.Validate")
        ' The manager is used before Initialize on purpose: ValidateLicense must throw
        ' InvalidOperationException until it is initialised.
        Assert.Throws(Of InvalidOperationException)(Function() manager.ValidateLicense())

        manager.Initialize("product", "YOUR_LICENSE_PRODUCT_KEY", "LanviNiaTests.Validate", "1.0.0.0", CType(Nothing, ImageSource))
        ' Initialize is expected to create a folder under the common application data folder,
        ' named after the application name passed in.
        Assert.True(Directory.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VALVOBEX", "LanviNiaTests.Validate")))

        ' With no licence, validation returns False and opens exactly one window, the registration
        ' window, whose title starts with the application name.
        Assert.False(manager.ValidateLicense())
        Dim window = Assert.Single(Windows.Shown)
        Assert.Equal("WndLicense", window.GetType().Name)
        Assert.StartsWith("LanviNiaTests.Validate", window.Title)
    End Sub

    <Fact>
    Public Sub RegisterWindow_EmptyKeyOffersTheProductNumber_KeyIsRefusedByTheServer()
        Windows.Reset()
        Dim manager = Initialized("LanviNiaTests.Register")
        Dim formAfterEmptyKey As Object = Nothing
        Dim resultAfterKey As Boolean? = True
        ' The handler runs on the Loaded event while the modal registration window is open. It
        ' therefore drives the form from inside RegisterLicense, before that call returns.
        Windows.OnShown = Sub(window)
                              If window.GetType().Name <> "WndLicense" Then Return
                              Dim form = CType(window.FindName("ContentControl"), ContentControl)
                              Dim save = CType(window.FindName("btnEnregistrer"), Button)
                              ' The key form is kept so it can be put back after the empty-key
                              ' click has replaced it.
                              Dim keyForm = CType(form.Content, UserControl)
                              ' All four boxes empty: the form switches to the product-number one.
                              save.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
                              formAfterEmptyKey = form.Content
                              ' A key typed in: the server refuses it and the window stays open.
                              form.Content = keyForm
                              ' Each of the four key boxes gets "AB12", so the second save click
                              ' sends a full key instead of taking the empty-key path again.
                              For Each box In {"txtNumeroLicense1", "txtNumeroLicense2", "txtNumeroLicense3", "txtNumeroLicense4"}
                                  CType(keyForm.FindName(box), TextBox).Text = "AB12"
                              Next
                              save.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
                              ' DialogResult stays Nothing while the refused key leaves the window
                              ' open. resultAfterKey starts at True, so if the handler never ran,
                              ' the Null check below fails.
                              resultAfterKey = window.DialogResult
                          End Sub

        ' RegisterLicense returns only after the window closes. With no key accepted it returns
        ' False, and the online licence still reads as invalid.
        Assert.False(manager.RegisterLicense())
        ' Empty boxes swap the content control to the product-number form.
        Assert.Equal("UscFallbackLicense", formAfterEmptyKey.GetType().Name)
        Assert.Null(resultAfterKey)
        Assert.False(manager.OnlineLicenseIsValid())
    End Sub

    <Fact>
    Public Sub RefusedLicence_QueriesAnswerNoLicence_DeactivateAndActivationCountsRefuse_NoNewVersion()
        Windows.Reset()
        Dim manager = Initialized("LanviNiaTests.Queries")
        ' Every query answers as for no licence: False, zero trial days, and Nothing for the
        ' expiry date and the key.
        Assert.False(manager.OnlineLicenseExists())
        Assert.False(manager.OnlineLicenseIsValid())
        Assert.False(manager.OnlineLicenseIsExpired())
        Assert.False(manager.OnlineLicenseIsTrial())
        Assert.Equal(0, manager.OnlineLicenseTrialDaysRemaining())
        Assert.Null(manager.OnlineLicenseExpiryDate())
        Assert.Null(manager.Key)
        Assert.False(manager.FallbackLicenseExists())
        Assert.False(manager.FallbackLicenseIsValid())
        ' The activation counts and deactivation throw ApplicationException instead of answering
        ' for a licence that does not exist.
        Assert.Throws(Of ApplicationException)(Function() manager.TimesActivated)
        Assert.Throws(Of ApplicationException)(Function() manager.MaxActivations)
        Assert.Throws(Of ApplicationException)(Sub() manager.DeactivateLicense())

        ' No newer version is reported, and checking for one opens no window.
        Assert.Null(manager.GetNewVersionAvailable())
        manager.CheckForNewVersion()
        Assert.Empty(Windows.Shown)
    End Sub

    <Fact>
    Public Sub About_ShowsNameVersionAndNoLicence()
        Windows.Reset()
        Dim manager = Initialized("LanviNiaTests.About")
        Dim version As Object = Nothing, licenceNumber As String = Nothing
        Dim onlineGrid As Visibility, fallbackGrid As Visibility
        ' Reads the About window's controls while it is shown, because ShowDialog blocks until the
        ' window closes.
        Windows.OnShown = Sub(window)
                              version = CType(window.FindName("lblVersion"), Label).Content
                              licenceNumber = CType(window.FindName("txtOnlineLicenseNumber"), TextBox).Text
                              onlineGrid = CType(window.FindName("gridOnlineLicense"), Grid).Visibility
                              fallbackGrid = CType(window.FindName("gridFallbackLicense"), Grid).Visibility
                          End Sub

        Dim about As New WndAbout("Produit Test", "1.2.3", New Date(2024, 1, 1), Nothing, manager)
        about.ShowDialog()

        Assert.Contains("Produit", Assert.Single(Windows.Shown).Title)
        Assert.Equal("1.2.3", version)
        ' With no licence, the online grid stays visible with an empty number, and the fallback
        ' grid is collapsed.
        Assert.Equal("", licenceNumber)
        Assert.Equal(Visibility.Visible, onlineGrid)
        Assert.Equal(Visibility.Collapsed, fallbackGrid)
    End Sub

    <Fact>
    Public Sub UnexpectedError_ReportNamesApplicationVersionAndError()
        Windows.Reset()
        Dim manager = Initialized("LanviNiaTests.Error")
        Dim details As String = Nothing
        ' Captures the details text when the error window loads.
        Windows.OnShown = Sub(window) details = CType(window.FindName("txtDetails"), TextBox).Text

        ' The report is expected to carry the application name and version given at Initialize,
        ' along with the exception's type name and message.
        WndUnexpectedException.Show(manager, New InvalidOperationException("panne"))

        Assert.Contains("LanviNiaTests.Error", details)
        Assert.Contains("1.0.0.0", details)
        Assert.Contains("System.InvalidOperationException", details)
        Assert.Contains("panne", details)
    End Sub

End Class
