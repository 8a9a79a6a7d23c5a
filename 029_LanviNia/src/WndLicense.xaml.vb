' Provides the modal license-registration window and a XAML markup extension for localized
' strings. The window starts by showing a UscNewLicense control and then either swaps in a
' UscFallbackLicense or asks the current control to register. Registration goes through
' IRegisterLicense, and a successful registration closes the dialog with DialogResult True.
' LangExtension resolves a XAML key against the assembly's My.Resources.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Resources
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace LanviNia
Partial Friend Class WndLicense
Inherits Window

    Private ReadOnly _licenseManager As LicenseManager

    Public Sub New(ByVal licenseManager As LicenseManager)

        _licenseManager = licenseManager

        ' ProductName reads _productName, so these fields must be set before the Title is built
        ' below.
        _productName = _licenseManager._applicationName
        _productVersion = _licenseManager._applicationVersion

        Icon = _licenseManager._applicationIcon

        Title = ProductName & ": " & Support.Messages.WndLicense_PremièreUtilisation

        InitializeComponent()

        ' The first click of btnEnregistrer checks this control's LicenseParts to decide between
        ' the fallback form and registration.
        ContentControl.Content = New UscNewLicense(_licenseManager)
        btnEnregistrer.IsEnabled = True

    End Sub

    Private _productName As String
    Public ReadOnly Property ProductName As String
        Get
            Return _productName
        End Get
    End Property

    Private _productVersion As String
    Public ReadOnly Property ProductVersion As String
        Get
            Return _productVersion
        End Get
    End Property

    Private Sub btnWebSite(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim reference As Process = Process.Start("http://www.product.example")
    End Sub

    Private Sub btnEmail(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim proc As Process = Process.Start("mailto:contact@product.example?subject=Support for products : " & ProductName)
    End Sub

    Private Sub btnEnregistrer_Click(sender As Object, e As RoutedEventArgs) Handles btnEnregistrer.Click

        Try
            ' If every license part is empty, the window swaps to the fallback form and does not
            ' register, so the dialog stays open.
            If TypeOf ContentControl.Content Is UscNewLicense AndAlso
                CType(ContentControl.Content, UscNewLicense).LicenseParts.All(Function(x) x = "") Then
                ContentControl.Content = New UscFallbackLicense(_licenseManager)
            Else
                Mouse.OverrideCursor = Cursors.Wait
                ' The current content must implement IRegisterLicense. Otherwise the cast throws,
                ' and the Catch reports the exception like any registration failure.
                CType(ContentControl.Content, IRegisterLicense).RegisterLicense()
                Mouse.OverrideCursor = Nothing
                Dim result = MessageBox.Show(Me, Support.Messages.LeProduitAÉtéEnregistréAvecSuccès, Title, MessageBoxButton.OK, MessageBoxImage.Information)
                ' Setting DialogResult ends ShowDialog and returns True to the caller.
                DialogResult = True
                Close()
            End If

        Catch ex As Exception
            Mouse.OverrideCursor = Nothing
            ' Any failure leaves the window open so the user can correct the entry and retry.
            Dim result = MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)

        Finally
            Mouse.OverrideCursor = Nothing
        End Try

    End Sub

End Class
End Namespace

Namespace L
Friend Class LangExtension
    Inherits MarkupExtension

    Private Shared _resourceManager As ResourceManager
    Private Shared _rootNamespace As String

    ''' <summary>
    ''' The manifest name is the root namespace plus "My.Resources", so it must match the project's
    ''' root namespace.
    ''' </summary>
    Shared Sub New()
        _rootNamespace = "LanviNia."
        _resourceManager = New ResourceManager(_rootNamespace & "My.Resources", Assembly.GetExecutingAssembly())
    End Sub

    Private _key As String

    Public Sub New(key As String)
        _key = key
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object

        Dim r As String = _resourceManager.GetString(_key)
        ' A missing key yields an empty string instead of Nothing, so the bound text appears
        ' blank.
        If r Is Nothing Then r = ""

        Return r

    End Function

End Class
End Namespace
