' A settings window: on load it fills its controls from My.Settings (general options, the names
' and sizes of the area, perimeter and length fields, and portal credentials), and OK validates,
' writes them back and saves. Validate relies on lstTextbox, which LoadCalcul fills from the
' Loaded handler, so the name checks only cover boxes registered at load. Validation errors travel
' as ApplicationException and are shown as an information message, while
' OperationCanceledException aborts silently and leaves the window open. The portal password is
' kept encrypted through AesEncryption and is decrypted to fill the password box and to detect
' changes.
Imports ArcGIS.Desktop.Framework.Dialogs
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox
Imports ArcGISPro_MeldeRio.PortailVALVOBEX.PortailVALVOBEXManager
Imports ArcGISPro_MeldeRio.Encryption
Imports ArcGISPro_MeldeRio.FeatureClassHelper.FeatureClassHelper
Public Class WndConfig
    ''' <summary>
    ''' Field-name boxes that Validate checks. It is empty until LoadCalcul runs and gets three more
    ''' entries on every Loaded event.
    ''' </summary>
    Private lstTextbox As New List(Of TextBox)
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Stops at the first failing box, so earlier boxes may already have been renamed. Nothing is
    ''' written to My.Settings here, so a failure leaves the stored settings untouched.
    ''' </summary>
    Private Sub Validate()
        For Each TB As TextBox In lstTextbox
            If TB.Text = "" Then
                Throw New ApplicationException(My.Resources.LeNomDUnDesChampsEstVideVeuillezInscrireUnNomPourTousLesChamps)
            End If
            ' A name differs from its sanitised form only when it breaks the field-name rules. The
            ' user may accept the automatic rename or cancel the whole save.
            If TB.Text <> FeatureClassHelper.FeatureClassHelper.GetValidFieldName(TB.Text) Then
                If MessageBox.Show(My.Resources.LesNomsDeChampsIndiquésSontInvalidesLesNomsDeChampsDoiventContenirUniquementDesLettresChiffresOuUnTiretBasLesChampsDoiventCommencerParUneLettreVoulezVousChangerAutomatiquementLesNoms, Me.Title, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    TB.Text = FeatureClassHelper.FeatureClassHelper.GetValidFieldName(TB.Text)
                Else
                    Throw New OperationCanceledException
                End If
            End If
            ' The text is upper-cased before the lookup, so this check only matches upper-case
            ' entries in Restrictions.FieldNames.
            If Restrictions.FieldNames.Contains(TB.Text.ToUpper) Then
                Throw New ApplicationException(String.Format(My.Resources.LeNomDeChamp0EstUnNomDeChampRéservéVeuillezChangerLeNomDeCeChampPourContinuer, TB.Text))
            End If
        Next
        ' IsChecked is a nullable Boolean, and "= True" treats an undetermined state as unchecked.
        ' The folder must exist only when the custom temporary folder is enabled.
        If chkCustomTemp.IsChecked = True Then
            If IO.Directory.Exists(txtCustomTemp.Text) = False Then
                Throw New ApplicationException(My.Resources.LeDossierTemporaireSélectionnéNExistePasImpossibleDeContinuer)
            End If
        End If
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub
    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LoadGeneral()
        LoadCalcul()
        LoadPortail()

    End Sub
    Private Sub LoadPortail()
        ' An empty stored value means no password was saved, and the password box is left blank.
        If Not String.IsNullOrEmpty(My.Settings.portailVALVOBEXPassword) Then
            pswPortailVALVOBEX.Password = AesEncryption.DecryptString(My.Settings.portailVALVOBEXPassword)
        End If
        txtPortailVALVOBEXUsername.Text = My.Settings.portailVALVOBEXUsername
        chkPortailDev.IsChecked = My.Settings.isPortailDev
    End Sub
    Private Sub LoadCalcul()
        lstTextbox.Add(txtAreaField)
        lstTextbox.Add(txtPerimeter)
        lstTextbox.Add(txtLength)
        txtAreaField.Text = My.Settings.FieldArea
        txtLength.Text = My.Settings.FieldLength
        txtPerimeter.Text = My.Settings.FieldPerimeter
        txtAreaLen.Text = My.Settings.FieldAreaLen.ToString
        txtLengthLen.Text = My.Settings.FieldLengthLen.ToString
        txtPerimeterLen.Text = My.Settings.FieldPerimeterLen.ToString
        txtAreaPreci.Text = My.Settings.FieldAreaPreci.ToString
        txtLengthPreci.Text = My.Settings.FieldLengthPreci.ToString
        txtPerimeterPreci.Text = My.Settings.FieldPerimeterPreci.ToString
    End Sub
    Private Sub LoadGeneral()
        chkDefQuery.IsChecked = My.Settings.useDefQueryForFeatureCount
        chkCustomTemp.IsChecked = My.Settings.isCustomTemp
        txtCustomTemp.Text = My.Settings.tempFolder
    End Sub
    ''' <summary>
    ''' Normalises the length and precision boxes when they lose focus. With only AllowDecimalPoint,
    ''' "7.00" parses to 7 and is rewritten as "7". "7.5", "-3", "1,000" and text fail to parse and
    ''' the box is emptied.
    ''' </summary>
    Private Sub PositiveIntegerValueOnly(sender As Object, e As RoutedEventArgs) Handles txtAreaLen.LostFocus, txtAreaPreci.LostFocus, txtPerimeterLen.LostFocus, txtPerimeterPreci.LostFocus, txtLengthLen.LostFocus, txtLengthPreci.LostFocus
        Dim textBox = CType(sender, TextBox)
        Dim text As String = textBox.Text
        Dim canConvert As Integer
        If Not Integer.TryParse(text, Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, canConvert) Then
            textBox.Text = ""
        Else
            If canConvert < 0 Then
                textBox.Text = ""
            Else
                textBox.Text = canConvert.ToString
            End If

        End If
    End Sub
    Private Sub SaveGeneral()
        My.Settings.useDefQueryForFeatureCount = chkDefQuery.IsChecked.Value
        My.Settings.isCustomTemp = chkCustomTemp.IsChecked.Value
        My.Settings.tempFolder = txtCustomTemp.Text
    End Sub
    Private Sub SaveCalcul()
        My.Settings.FieldArea = txtAreaField.Text
        My.Settings.FieldPerimeter = txtPerimeter.Text
        My.Settings.FieldLength = txtLength.Text
        ' A length or precision box emptied on lost focus (invalid value) keeps its saved value.
        Dim value As Integer
        ' An emptied box fails TryParse, so the previous setting stays. Boxes that passed the
        ' lost-focus check hold plain digits and parse here.
        If Integer.TryParse(txtAreaLen.Text, value) Then My.Settings.FieldAreaLen = value
        If Integer.TryParse(txtPerimeterLen.Text, value) Then My.Settings.FieldPerimeterLen = value
        If Integer.TryParse(txtLengthLen.Text, value) Then My.Settings.FieldLengthLen = value
        If Integer.TryParse(txtAreaPreci.Text, value) Then My.Settings.FieldAreaPreci = value
        If Integer.TryParse(txtPerimeterPreci.Text, value) Then My.Settings.FieldPerimeterPreci = value
        If Integer.TryParse(txtLengthPreci.Text, value) Then My.Settings.FieldLengthPreci = value
    End Sub
    ''' <summary>
    ''' Permet de spécifier à l'utilisateur que l'activation de requête par définition affecte les performances
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChkDefQuery_Checked() Handles chkDefQuery.Click
        ' Warns only when the click leaves the box checked. Unchecking exits without a message.
        If Not chkDefQuery.IsChecked Then
            Exit Sub
        End If
        MessageBox.Show(My.Resources.CetteOptionPeutRalentifSignificativementLAffichageDesCouches, Me.Title)
    End Sub
    Private Sub chkPortailDev_Checked(sender As Object, e As RoutedEventArgs) Handles chkPortailDev.Click
        ' Changes the in-memory setting at once, outside the OK path. It is written to disk by the
        ' next My.Settings.Save, even if the window is then cancelled.
        My.Settings.isPortailDev = chkPortailDev.IsChecked.Value
    End Sub
    Private Sub btnSelectOutputPath_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectOutputPath.Click
        Dim strStartPath As String = My.Resources.DossierTemporaire
        Dim strTitreFenetre As String = My.Resources.DossierTemporaire
        ' An empty result is treated as a cancelled dialog, so the current path stays.
        Dim strReturn As String = BrowserDialogs.BrowserDialogs.GetFolderDialog(strStartPath, strTitreFenetre, txtCustomTemp.Text)
        If strReturn = "" Then
            Exit Sub
        End If
        txtCustomTemp.Text = strReturn
    End Sub

    ''' <summary>
    ''' Validate runs before any write, so invalid input changes no setting. SavePortailInfo handles
    ''' its own errors and does not rethrow them. After a portal failure, the general and field
    ''' settings are still saved and the window closes, while the stored credentials stay as they
    ''' were.
    ''' </summary>
    Private Async Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click
        Try
            Validate()
            SaveGeneral()
            SaveCalcul()
            Await SavePortailInfo()
            My.Settings.Save()
            Me.Close()
        Catch ex As OperationCanceledException
            'Rien à faire ici
        Catch exM As ApplicationException
            ' Only Validate's errors reach this point. The window stays open for correction.
            MessageBox.Show(Me, exM.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Skips the portal when nothing changed and clears the credentials when both boxes are empty.
    ''' Otherwise it proves the credentials by requesting an access token before storing them.
    ''' </summary>
    Private Async Function SavePortailInfo() As Task
        Try
            'Vérifier si l'usager a fait un modification avant de se connecter au portail.
            If txtPortailVALVOBEXUsername.Text = My.Settings.portailVALVOBEXUsername Then
                'S'il n,y a pas de mot de passe dans la config utilisateur, mais pas dans le portail.
                If Not My.Settings.portailVALVOBEXPassword = "" Then
                    ' Same username and same decrypted password means nothing changed, so no
                    ' network call is made.
                    If pswPortailVALVOBEX.Password = AesEncryption.DecryptString(My.Settings.portailVALVOBEXPassword) Then
                        'S'il y a déjà un mot de passe
                        Exit Function
                    End If
                End If
            End If
            'Si l'usager a effacé son nom d'usager et son mdp, on efface donc toutes les infos dans My.Settings.
            If txtPortailVALVOBEXUsername.Text = "" AndAlso pswPortailVALVOBEX.Password = "" Then
                ' Both values are cleared and saved at once. This does not wait for BtnOK's own
                ' Save.
                My.Settings.portailVALVOBEXUsername = ""
                My.Settings.portailVALVOBEXPassword = ""
                My.Settings.Save()
                Exit Function
            End If

            ' Blocks input and shows a wait cursor during the token request. The Finally block
            ' restores both, also on the early exits above.
            Me.IsHitTestVisible = False
            Mouse.OverrideCursor = Cursors.Wait
            Dim tokenTask As Task
            tokenTask = Nothing
            ' A token is requested only when both boxes are filled. A username with a blank
            ' password skips the check and is stored with an empty password.
            If Not String.IsNullOrEmpty(txtPortailVALVOBEXUsername.Text) AndAlso Not String.IsNullOrEmpty(pswPortailVALVOBEX.Password) Then
                tokenTask = GetAccessToken(txtPortailVALVOBEXUsername.Text, pswPortailVALVOBEX.Password)
            End If
            If tokenTask IsNot Nothing Then
                Try
                    Await tokenTask
                Catch exB As Exception
                    ' Any failure of the token request becomes an ApplicationException. The outer
                    ' handler then shows the localised message, and the new credentials are not
                    ' stored.
                    Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortailAvecLUsagerEtLeMotDePasseSpécifiés)
                End Try
            End If

            'On vérifie ensuite que l'on peut accéder au répertoire de configuration.
            Dim configTask As Task
            configTask = Nothing

            If configTask IsNot Nothing Then
                Try
                    Await configTask
                Catch exC As Exception
                    Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuCloudAvecLeFichierDeConfigurationSpécifié)
                End Try
            End If

            My.Settings.portailVALVOBEXUsername = txtPortailVALVOBEXUsername.Text
            If Not String.IsNullOrEmpty(pswPortailVALVOBEX.Password) Then
                ' Stored encrypted. LoadPortail and the change check above decrypt it with
                ' DecryptString.
                My.Settings.portailVALVOBEXPassword = AesEncryption.EncryptString(pswPortailVALVOBEX.Password)
            Else
                My.Settings.portailVALVOBEXPassword = ""
            End If

            ' Saved here as well as in BtnOK_Click, so the credentials persist as soon as they are
            ' verified.
            My.Settings.Save()
        Catch exM As ApplicationException
            MessageBox.Show(Me, exM.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' Any other failure shows the generic connection error followed by the exception text.
            MessageBox.Show(Me, My.Resources.ErreurDeConnexion & vbCrLf & vbCrLf & ex.Message)
        Finally
            ' Runs on every path, including early exits, so the window is never left unresponsive.
            Me.IsHitTestVisible = True
            Mouse.OverrideCursor = Nothing
        End Try
    End Function
End Class
