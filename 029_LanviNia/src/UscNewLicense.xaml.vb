' Lets a user enter a license key split across four text boxes and activates it through the
' LicenseSpring manager passed to the constructor. Pasting a dash-separated key fills all four
' boxes at once, and typing a fourth character in a box moves focus to the next one.
' RegisterLicense checks that each box holds exactly four characters, joins them with dashes into
' XXXX-XXXX-XXXX-XXXX form and activates the key. Library exceptions are rethrown as
' ApplicationException with a localized message.
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports LicenseSpring

Namespace LanviNia
Partial Public Class UscNewLicense
    Implements IRegisterLicense

    Private ReadOnly ce As LicenseManager
    ''' <summary>
    ''' Starts False and becomes True only in the "Alt" branch of the text-changed handler; it is
    ''' converted with CBool and passed as the second argument to ActivateLicense.
    ''' </summary>
    Private cf As Object = False

    Public Sub New(licenseManager As LicenseManager)
        ce = licenseManager
        InitializeComponent()

        ' All four boxes get the handler, so pasting a full key into any of them fills every box.
        DataObject.AddPastingHandler(txtNumeroLicense1, AddressOf OnPaste)
        DataObject.AddPastingHandler(txtNumeroLicense2, AddressOf OnPaste)
        DataObject.AddPastingHandler(txtNumeroLicense3, AddressOf OnPaste)
        DataObject.AddPastingHandler(txtNumeroLicense4, AddressOf OnPaste)
    End Sub

    Public ReadOnly Property LicenseParts As List(Of String)
        Get
            Return New String() {txtNumeroLicense1.Text, txtNumeroLicense2.Text, txtNumeroLicense3.Text, txtNumeroLicense4.Text}.ToList()
        End Get
    End Property

    Private Sub OnPaste(ByVal sender As Object, ByVal e As DataObjectPastingEventArgs)
        If Not e.SourceDataObject.GetDataPresent(DataFormats.UnicodeText, True) Then Return
        Dim clipboardData As String = e.SourceDataObject.GetData(DataFormats.UnicodeText)

        Dim clipboardDataParts = clipboardData.Split("-")
        ' Only text with exactly three dashes is taken over: "ab12-CD34-ef56-GH78x" fills the
        ' boxes with ab12, CD34, ef56 and GH78, since each part is trimmed and cut to four
        ' characters. Any other paste keeps the default behaviour.
        If clipboardDataParts.Count = 4 Then
            txtNumeroLicense1.Text = New String(clipboardDataParts(0).Trim.Take(4).ToArray())
            txtNumeroLicense2.Text = New String(clipboardDataParts(1).Trim.Take(4).ToArray())
            txtNumeroLicense3.Text = New String(clipboardDataParts(2).Trim.Take(4).ToArray())
            txtNumeroLicense4.Text = New String(clipboardDataParts(3).Trim.Take(4).ToArray())
            e.Handled = True
        End If
    End Sub
    Private Sub TxtNumeroLicense_OnTextChanged(sender As Object, e As TextChangedEventArgs)
        ' A change adding more than one character at once, such as a paste, leaves focus where it
        ' is.
        If e.Changes.Any AndAlso e.Changes.First.AddedLength > 1 Then Return
        Dim inputWasAltKey = {txtNumeroLicense1.Text, txtNumeroLicense2.Text, txtNumeroLicense3.Text, txtNumeroLicense4.Text}.All(Function(x) x = "Alt")
        If inputWasAltKey Then
            For Each txtBox In {txtNumeroLicense1, txtNumeroLicense2, txtNumeroLicense3, txtNumeroLicense4}
                txtBox.Text = ""
            Next
            cf = True
            txtNumeroLicense1.Focus()
            Return
        End If

        Dim txtBox_ = DirectCast(sender, TextBox)
        ' Four or more characters move focus to the next control in tab order.
        If txtBox_.Text.Length >= 4 Then
            Dim nextConroll = txtBox_.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If

    End Sub
    Public Sub RegisterLicense() Implements IRegisterLicense.RegisterLicense
        VerifierCouper_()
    End Sub


    Private Sub VerifierCouper_()
        For Each txt In {txtNumeroLicense1, txtNumeroLicense2, txtNumeroLicense3, txtNumeroLicense4}
            ' Boxes are checked in order, and the first one that is empty or not four characters
            ' long stops validation.
            If txt.Text = "" Then Throw New ApplicationException(Support.Messages.VousDevezSaisirLeNuméroDeLicence)
            If txt.Text.Length <> 4 Then Throw New ApplicationException(Support.Messages.LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant + "XXXX-XXXX-XXXX-XXXX")
        Next

        Dim tou = String.Join("-", {txtNumeroLicense1.Text, txtNumeroLicense2.Text, txtNumeroLicense3.Text, txtNumeroLicense4.Text})
        Try
            Dim J = LicenseID.FromKey(tou)
            Dim K = ce.ActivateLicense(J, CBool(cf))
            ' A null activation result gets the same message as an unknown key.
            If K Is Nothing Then Throw New LicenseNotFoundException()
            Dim l = K.Check()
        Catch ex As LicenseActivationException
            Throw New ApplicationException(Support.Messages.ErreurImpossibleDActiverLaLicence + vbNewLine & ex.Message)
        Catch ex As NetworkException
            Throw New ApplicationException(Support.Messages.VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée)
        Catch ex As LicenseNotFoundException
            Throw New ApplicationException(Support.Messages.ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa)
        Catch ex As TrialLicenseExpiredException
            Throw New ApplicationException(Support.Messages.VotreLicenceDÉvaluationEstExpirée)
        Catch ex As LicenseExpiredException
            Throw New ApplicationException(Support.Messages.VotreLicenceEstExpirée)
        End Try
    End Sub
End Class
End Namespace
