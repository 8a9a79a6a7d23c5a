Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports ILicenseStorage = LicenseSpring.ILicenseStorage
Imports LicenseDeletedException = LicenseSpring.LicenseDeletedException
Imports LicenseDisabledException = LicenseSpring.LicenseDisabledException
Imports LicenseExpiredException = LicenseSpring.LicenseExpiredException
Imports LicenseInactiveException = LicenseSpring.LicenseInactiveException
Imports LicenseManagerFactory = LicenseSpring.LicenseManagerFactory
Imports NetworkException = LicenseSpring.NetworkException
Imports TrialLicenseExpiredException = LicenseSpring.TrialLicenseExpiredException
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Support

Namespace LanviNia

''' <summary>
''' Holds one instance per name and wraps two licence sources: a LicenseSpring manager for online
''' keys and a LicenseChecker for offline keys tied to a product number. Initialize must run before
''' validation. ValidateLicense tries the offline key first, then the online licence, then the
''' registration dialog.
''' </summary>
Public Class LicenseManager
    ''' <summary>Kind of licence the registration window offers: online key or product number (offline).</summary>
    Public Enum LicenseType
        Online
        ProductNumber
    End Enum

    ''' <summary>
    ''' Maps each name passed to Instance to its manager. Instance() with no argument uses the
    ''' empty-string key.
    ''' </summary>
    Private Shared instances As New Dictionary(Of String, LicenseManager)

    ''' <summary>
    ''' This field and the shared key below are passed, together with the product code, name and
    ''' version, into the LicenseSpring Configuration built in InitializeOnlineApi.
    ''' </summary>
    Private ReadOnly LicenseServiceApiToken As String = "YOUR_LICENSESPRING_API_TOKEN"
    Private ReadOnly LicenseServiceSharedKey As String = "YOUR_LICENSESPRING_SHARED_KEY"
    Friend _applicationName As String
    Friend _applicationVersion As String
    Friend _applicationIcon As ImageSource
    Friend _productCode As String

    Private m_licenseManager As LicenseSpring.LicenseManager
    Private m_trialAlreadyPresented As Boolean = False
    Private m_licenseExpiryAlreadyPresented As Boolean = False
    ''' <summary>
    ''' Each of these flags limits a notice, or the server check in ValidateOnlineLicense, to once
    ''' per instance for the life of the process.
    ''' </summary>
    Private m_trialExpiringAlreadyPresented As Boolean = False
    Private ScrambleKey As String 'Décodage de la clef de licence Legacy
    ''' <summary>
    ''' Stays Nothing when no scramble key was given or the LicenseChecker constructor threw. In
    ''' either case FallbackLicenseExists returns False.
    ''' </summary>
    Private m_fallbackLicense As LicenseChecker
    ''' <summary>
    ''' Set only at the very end of Initialize1. If any step throws, the instance stays
    ''' uninitialized, and a later Initialize call runs every step again.
    ''' </summary>
    Private m_initialized As Boolean = False

    ''' <summary>
    ''' Runs once, the first time the type is used, so the resolver is registered before any code
    ''' that needs the embedded assembly is loaded.
    ''' </summary>
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnCurrentDomainOnAssemblyResolve
    End Sub

    ''' <summary>
    ''' Extracts the simple name from the requested assembly name. For example, "CrystalReport8,
    ''' Version=…, Culture=neutral" becomes "CrystalReport8", and "CrystalReport8.dll" also becomes
    ''' "CrystalReport8". Spaces are then turned into underscores. Any other name returns Nothing,
    ''' so the runtime carries on with its normal failure.
    ''' </summary>
    Private Shared Function OnCurrentDomainOnAssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        Dim name As String = If(args.Name.Contains(","), args.Name.Substring(0, args.Name.IndexOf(","c)), args.Name.Replace(".dll", ""))
        name = name.Replace(" ", "_")

        If Not name.Contains("CrystalReport8") Then
            Return Nothing
        End If

        ' Names ending in "_resources" are refused, so only the main assembly is served from the
        ' embedded byte array.
        If name.EndsWith("_resources") Then
            Return Nothing
        End If

        Dim bin As Byte() = CType(Messages.ResourceManager.GetObject("CrystalReport8"), Byte())
        Return Assembly.Load(bin)
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates the instance on first access for a given name. Later accesses with the same name
    ''' return that same object, so state set by Initialize is shared by every caller using that
    ''' name.
    ''' </summary>
    Public Shared ReadOnly Property Instance(Optional name As String = "") As LicenseManager
        Get
            If Not instances.ContainsKey(name) Then
                instances(name) = New LicenseManager()
            End If

            Return instances(name)
        End Get
    End Property

    Friend Function LicenseFallback() As LicenseChecker
        Return m_fallbackLicense
    End Function

    ''' <summary>
    ''' Builds CommonApplicationData\&lt;fixed folder&gt;\&lt;application name&gt;. It depends on
    ''' _applicationName, so the result is only meaningful after Initialize1 has stored the name.
    ''' </summary>
    Friend Function GetDataFolder() As String
        Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VALVOBEX"), Me._applicationName)
    End Function

    Public Sub Initialize(ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As ImageSource)
        Initialize1("", fallbackScrambleKey, applicationName, applicationVersion, applicationIcon)
    End Sub

    Public Sub Initialize(ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As System.Drawing.Bitmap)
        Initialize1("", fallbackScrambleKey, applicationName, applicationVersion, ConvertToBitmapSource(applicationIcon))
    End Sub

    Public Sub Initialize(ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As System.Drawing.Icon)
        Initialize1("", fallbackScrambleKey, applicationName, applicationVersion, ConvertToBitmapSource(applicationIcon))
    End Sub

    Public Sub Initialize(ByVal productCode As String, ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As ImageSource)
        Initialize1(productCode, fallbackScrambleKey, applicationName, applicationVersion, applicationIcon)
    End Sub

    Public Sub Initialize(ByVal productCode As String, ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As System.Drawing.Bitmap)
        Initialize1(productCode, fallbackScrambleKey, applicationName, applicationVersion, ConvertToBitmapSource(applicationIcon))
    End Sub

    Public Sub Initialize(ByVal productCode As String, ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As System.Drawing.Icon)
        Initialize1(productCode, fallbackScrambleKey, applicationName, applicationVersion, ConvertToBitmapSource(applicationIcon))
    End Sub

    ''' <summary>
    ''' All six public Initialize overloads end here. Icons given as Bitmap or Icon are first
    ''' converted to WPF images. The three overloads without a product code pass "", which skips the
    ''' online API entirely.
    ''' </summary>
    Private Sub Initialize1(ByVal productCode As String, ByVal fallbackScrambleKey As String, ByVal applicationName As String, ByVal applicationVersion As String, ByVal applicationIcon As ImageSource)
        ' Returns silently on repeat calls, even when the arguments differ. The first successful
        ' call's values stay in place.
        If m_initialized Then
            Return
        End If

        Me._applicationName = applicationName
        Me._applicationVersion = applicationVersion
        Me._applicationIcon = applicationIcon
        Me._productCode = productCode
        Me.ScrambleKey = fallbackScrambleKey

        ' A failure to build the offline checker is swallowed. Validation then simply finds no
        ' fallback licence.
        Try
            If Not String.IsNullOrEmpty(Me.ScrambleKey) Then
                m_fallbackLicense = New LicenseChecker(ScrambleKey, Me._applicationName, GetDataFolder())
            End If
        Catch ex As System.Exception

        End Try

        ' The folder holds both the offline key and the LicenseSpring files. If it cannot be
        ' created, the error is reported to the caller as an ApplicationException.
        Try
            If Not Directory.Exists(GetDataFolder()) Then
                Dim di As DirectoryInfo = Directory.CreateDirectory(GetDataFolder())
            End If
        Catch ex As System.Exception
            Throw New System.ApplicationException(Messages.ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence)
        End Try

        Try
            ' Without a product code, m_licenseManager stays Nothing. The members that read
            ' CurrentLicense without a null check then need a product code to have been supplied.
            If Not String.IsNullOrEmpty(productCode) Then
                InitializeOnlineApi()
            End If
        Catch ex As System.Exception
            Throw New System.ApplicationException(Messages.ImpossibleDInitialiserLeGestionnaireDeLicence)
        End Try

        m_initialized = True
    End Sub

    ''' <summary>
    ''' Can run a second time from ActivateLicense. Each run replaces m_licenseManager with a
    ''' freshly created and initialized instance.
    ''' </summary>
    Private Sub InitializeOnlineApi()
        ' Current configuration allows the LicenseSpring library to find and access the installation id for automatic initialization
        Dim options As New LicenseSpring.ExtendedOptions()

        options.LicenseFilePath = GetDataFolder()
        options.CollectNetworkInfo = True

        ' Perform automatic initialization using the ID file
        Dim id As String = Path.Combine(GetDataFolder(), "InstallationID.bin")

        ' The marker file is created by ActivateLicense for multi-user licences. When present, the
        ' AutoId device-ID algorithm is selected; otherwise the library default applies.
        If File.Exists(id) Then
            options.DeviceIdAlgorithm = LicenseSpring.DeviceIDAlgorithm.AutoId
        End If

        Dim config As New LicenseSpring.Configuration(LicenseServiceApiToken, LicenseServiceSharedKey, Me._productCode, Me._applicationName, Me._applicationVersion, options)

        Dim m_factory As New LicenseSpring.LicenseManagerFactory

        m_licenseManager = m_factory.CreateLicenseManager()

        m_licenseManager.Initialize(config, Nothing)
    End Sub

    ''' <summary>
    ''' Save leaves the stream at its end, so it is rewound before decoding. OnLoad decodes
    ''' immediately, so the returned image stays usable after the Using block disposes the stream.
    ''' </summary>
    Private Shared Function ConvertToBitmapSource(ByVal application As System.Drawing.Icon) As ImageSource
        Using stream As New MemoryStream()
            application.Save(stream)
            stream.Seek(0, SeekOrigin.Begin)
            Return BitmapFrame.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
        End Using
    End Function

    Private Shared Function ConvertToBitmapSource(ByVal application As System.Drawing.Bitmap) As ImageSource
        Using stream As New MemoryStream()
            application.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            stream.Seek(0, SeekOrigin.Begin)
            Return BitmapFrame.Create(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
        End Using
    End Function

    Public Function ValidateLicense() As Boolean
        Return ValidateLicenseInternal()
    End Function

    ''' <summary>
    ''' A fallback key that exists but is invalid shows an error and then falls through to the
    ''' online check. An ApplicationException raised anywhere here, including from the network
    ''' handler of ValidateOnlineLicense, is shown to the user and ends with False, without opening
    ''' the dialog.
    ''' </summary>
    Private Function ValidateLicenseInternal() As Boolean

        AssertInitialized()

        Try
            If FallbackLicenseExists() AndAlso ValidateFallbackProductNumber() Then
                Return True
            End If

            If OnlineLicenseExists() AndAlso ValidateOnlineLicense() Then
                Return True
            End If

            ' RegisterLicense calls ValidateLicense again after the dialog succeeds. This loop
            ' repeats until a licence validates or the user cancels the dialog.
            Return RegisterLicense()
        Catch ex As ApplicationException
            ' For customer consumption
            Dim result = MessageBox.Show(ex.Message, _applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As Exception
            ' For application programers
            WndUnexpectedException.Show(Me, ex)
            Return False
        End Try
    End Function

    Public Function RegisterLicense() As Boolean

        Dim m_wndRegistration As New WndLicense(Me)
        If m_wndRegistration.ShowDialog() Then
            Return ValidateLicense()
        Else
            Return False
        End If

    End Function

    Public Function OnlineLicenseExists() As Boolean
        Return m_licenseManager IsNot Nothing AndAlso m_licenseManager.CurrentLicense IsNot Nothing
    End Function

    Private Sub AssertInitialized()
        If Not m_initialized Then
            Throw New InvalidOperationException("Le gestionnaire de licence doit être initialisé")
        End If
    End Sub

    Private Function ValidateOnlineLicense() As Boolean
        Dim result As MessageBoxResult

        Try
            ' The server check and the notices below run only until this block first completes
            ' without throwing. After that, later calls in the same process skip straight to the
            ' trial notice and the update check.
            If Not m_trialAlreadyPresented Then
                Dim check As LicenseSpring.InstallationFile = m_licenseManager.CurrentLicense.Check(Nothing, False)

                Try
                    Dim id As String = Path.Combine(GetDataFolder(), "InstallationID.bin")
                    If File.Exists(id) Then
                        Dim fi As New FileInfo(id)
                        Dim security As FileSecurity = fi.GetAccessControl()
                        ' Grants the Everyone SID full control of the installation-ID file, so
                        ' that other user accounts can read the marker. Any failure here is
                        ' ignored.
                        security.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
                        fi.SetAccessControl(security)
                    End If
                Catch ex As Exception
                    ' Pas graver
                End Try

                ' Applies to non-trial licences and to trial licences of type Perpetual. Example:
                ' 12 days remaining gives the message with "12" and the "s" suffix; 1 day gives no
                ' suffix.
                If m_licenseManager.CurrentLicense.DaysRemaining() <= 30 AndAlso (Not m_licenseManager.CurrentLicense.IsTrial() OrElse (m_licenseManager.CurrentLicense.Type() = LicenseSpring.LicenseType.Perpetual AndAlso m_licenseManager.CurrentLicense.IsTrial())) Then
                    ' Permanent License
                    result = MessageBox.Show(String.Format(Messages.VotreLicenceExpireDans0Jour1, m_licenseManager.CurrentLicense.DaysRemaining(), If(m_licenseManager.CurrentLicense.DaysRemaining() > 1, "s", "")), Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
                    m_licenseExpiryAlreadyPresented = True
                End If

                ' A non-trial Perpetual licence is released with Deactivate(True) and then
                ' rejected. The Exception thrown here is caught by the general handler below,
                ' which shows the message and returns False, so ValidateLicense then opens the
                ' registration dialog.
                If m_licenseManager.CurrentLicense.Type() = LicenseSpring.LicenseType.Perpetual AndAlso Not m_licenseManager.CurrentLicense.IsTrial() Then
                    Dim deactivationSuccessful As Boolean = m_licenseManager.CurrentLicense.Deactivate(True)
                    ' False is only returned when online deactivation fails and forced offline deactivation must then be performed
                    ' Therefore throw an exception here and let the user try without offline mode or later when an internet connection is restablished
                    Throw New Exception(Messages.LeTypeDeLicenseEstInvalide)
                End If

                m_trialAlreadyPresented = True
            End If

            ' Shown once per process, only for valid trial licences that are not of type
            ' Perpetual.
            If Not m_trialExpiringAlreadyPresented AndAlso m_licenseManager.CurrentLicense IsNot Nothing AndAlso m_licenseManager.CurrentLicense.IsValid() AndAlso m_licenseManager.CurrentLicense.IsTrial() AndAlso m_licenseManager.CurrentLicense.Type() <> LicenseSpring.LicenseType.Perpetual Then
                Dim expires As Integer = m_licenseManager.CurrentLicense.DaysRemaining()
                result = MessageBox.Show(String.Format(Messages.VotreLicenceDÉvaluationExpireDans0Jour1, m_licenseManager.CurrentLicense.DaysRemaining(), If(m_licenseManager.CurrentLicense.DaysRemaining() > 1, "s", "")), Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
                m_trialExpiringAlreadyPresented = True
            End If

            CheckForNewVersion()

            Return True
        Catch netEx As LicenseSpring.NetworkException
            ' Offline grace period. A valid licence is still accepted while its last successful
            ' check is at most 30 days old. The exceptions thrown in this handler are not caught
            ' by the sibling handlers below; they reach ValidateLicenseInternal instead.
            If m_licenseManager.CurrentLicense.IsValid Then
                ' Online Validation period check
                Dim timeSinceLastValidation As TimeSpan = DateTime.Now - m_licenseManager.CurrentLicense.LastCheckDate
                ' License validation period is hardcoded to be 30 days from last check
                If (timeSinceLastValidation.TotalDays > 30) Then
                    Throw New ApplicationException(Messages.LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence)
                End If

                Dim textIndicator As String
                ' Example: 12.3 days since the last check gives 30 - 13 = 17 days. A value between
                ' 28 and 29 days gives 1 and the singular text. A value above 29 gives 0 with the
                ' plural text.
                Dim daysRemaining As Double = 30 - Math.Ceiling(timeSinceLastValidation.TotalDays)
                If (daysRemaining = 1) Then
                    textIndicator = Messages._1JourRestantAvantDeDevoirValiderLaLicenceParInternet
                Else
                    textIndicator = daysRemaining.ToString & Messages.JoursRestantsAvantDeDevoirValiderLaLicenceParInternet
                End If
                result = MessageBox.Show(textIndicator, Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
                ' m_trialAlreadyPresented is not set on this path, so the next validation tries
                ' the server check again.
                Return True
            Else
                Throw New ApplicationException(Messages.VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée)
            End If
        Catch ex As LicenseInactiveException
            ' These handlers show the licence owner's e-mail address in the message so the user
            ' knows whom to contact. Each returns False, which leads ValidateLicense on to the
            ' registration dialog.
            result = MessageBox.Show(String.Format(Messages.VotreLicenceEstInactiveVeuillezContacter0, m_licenseManager.CurrentLicense.Owner().Email), Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As LicenseDeletedException
            result = MessageBox.Show(String.Format(Messages.VotreLicenceAÉtéSuppriméeVeuillezContacter0, m_licenseManager.CurrentLicense.Owner().Email), Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As LicenseDisabledException
            result = MessageBox.Show(String.Format(Messages.VotreLicenceAÉtéDésactivéeVeuillezContacter0, m_licenseManager.CurrentLicense.Owner().Email), Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As TrialLicenseExpiredException
            result = MessageBox.Show(Messages.VotreLicenceDÉvaluationEstExpirée, Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As LicenseExpiredException
            result = MessageBox.Show(Messages.VotreLicenceEstExpirée, Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Catch ex As Exception
            result = MessageBox.Show(ex.Message, Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Local licence storage is cleared only when Deactivate(False) returns without throwing. A
    ''' network failure leaves the local licence in place and is reported as an
    ''' ApplicationException.
    ''' </summary>
    Public Sub DeactivateLicense()
        AssertInitialized()

        If OnlineLicenseExists() Then
            Try
                Dim success As Boolean = Me.m_licenseManager.CurrentLicense.Deactivate(False)
                m_licenseManager.ClearLocalStorage()
            Catch ex As NetworkException
                Throw New ApplicationException(Messages.VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence)
            End Try
        Else
            Throw New ApplicationException(Messages.AucuneLicenceActive)
        End If
    End Sub

    ''' <summary>
    ''' Requires a valid online licence; otherwise it throws an ApplicationException. The library
    ''' count is narrowed to Integer with CInt.
    ''' </summary>
    Public ReadOnly Property TimesActivated() As Integer
        Get
            AssertInitialized()
            ThrowExceptionIfNoValidOnlineLicense()
            Return CInt(m_licenseManager.CurrentLicense.TimesActivated())
        End Get
    End Property

    Public ReadOnly Property MaxActivations() As Integer
        Get
            AssertInitialized()
            ThrowExceptionIfNoValidOnlineLicense()
            Return CInt(m_licenseManager.CurrentLicense.MaxActivations())
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than throwing when no online licence is present.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            AssertInitialized()
            Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
            Return If(license Is Nothing, Nothing, license.Key())
        End Get
    End Property

    Public Function OnlineLicenseIsValid() As Boolean
        Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
        Return license IsNot Nothing AndAlso license.IsValid()
    End Function

    ''' <summary>
    ''' These two members return fixed values and do not consult the current licence.
    ''' </summary>
    Public Function OnlineLicenseIsPerpetual() As Boolean
        Return False
    End Function

    Public Function OnlineLicenseIsTimeLimited() As Boolean
        Return True
    End Function

    Public Function OnlineLicenseExpiryDate() As Date?
        Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
        Return If(license Is Nothing, CType(Nothing, DateTime?), license.ValidityPeriod())
    End Function

    Public Function OnlineLicenseIsExpired() As Boolean
        Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
        Return If(license Is Nothing, False, license.IsExpired())
    End Function

    ''' <summary>
    ''' True only for a trial licence whose type is TimeLimited. With no licence it returns False.
    ''' </summary>
    Public Function OnlineLicenseIsTrial() As Boolean
        Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
        Return If(license IsNot Nothing AndAlso license.IsTrial(), license.Type() = LicenseSpring.LicenseType.TimeLimited, False)
    End Function

    Public Function OnlineLicenseTrialDaysRemaining() As Integer
        Dim license As LicenseSpring.ILicense = m_licenseManager.CurrentLicense
        Return If(license IsNot Nothing, license.DaysRemaining(), 0)
    End Function

    Public Function FallbackLicenseExists() As Boolean
        Return m_fallbackLicense IsNot Nothing AndAlso Not String.IsNullOrEmpty(m_fallbackLicense.GetKey())
    End Function

    Public Function FallbackLicenseIsValid() As Boolean
        Return m_fallbackLicense IsNot Nothing AndAlso m_fallbackLicense.IsValid()
    End Function

    ''' <summary>
    ''' Shows the value from GetComputerName as the product number. It requires m_fallbackLicense to
    ''' be set, as does FallbackLicenseKey below.
    ''' </summary>
    Public ReadOnly Property FallbackLicenseProductNumber() As String
        Get
            Return m_fallbackLicense.GetComputerName()
        End Get
    End Property

    Public ReadOnly Property FallbackLicenseKey() As String
        Get
            Return m_fallbackLicense.GetKey()
        End Get
    End Property

    Private Sub ThrowExceptionIfNoValidOnlineLicense()
        If Not OnlineLicenseIsValid() Then
            Throw New ApplicationException(Messages.AucuneLicenceActive)
        End If
    End Sub

    Private Function ValidateFallbackProductNumber() As Boolean

        If m_fallbackLicense Is Nothing OrElse Not m_fallbackLicense.IsValid() Then
            Dim result = MessageBox.Show(Messages.ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa, Me._applicationName, MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' For a multi-user licence, writes an empty marker file and re-initializes the API so that
    ''' AutoId takes effect before activation. Otherwise the marker is deleted, but the current
    ''' manager is kept.
    ''' </summary>
    Friend Function ActivateLicense(licenseId As LicenseSpring.LicenseID, Optional multiUserLicense As Boolean = False) As LicenseSpring.ILicense
        Dim id As String = Path.Combine(GetDataFolder(), "InstallationID.bin")
        If multiUserLicense Then
            File.WriteAllText(id, "")
            InitializeOnlineApi()
        Else
            If File.Exists(id) Then
                File.Delete(id)
            End If
        End If

        Dim license As LicenseSpring.ILicense
        license = Me.m_licenseManager.ActivateLicense(licenseId)

        If (license Is Nothing) Then
            Return Nothing
        End If

        ' Applies the same rule as validation: a non-trial Perpetual licence is deactivated and
        ' the activation is reported as failed by returning Nothing.
        If (license.Type() = LicenseSpring.LicenseType.Perpetual AndAlso Not license.IsTrial()) Then
            Dim deactivationSuccessful As Boolean = Me.m_licenseManager.CurrentLicense.Deactivate(True)
            ' False is only returned when online deactivation fails and forced offline deactivation must then be performed
            Return Nothing
        End If

        Return license
    End Function

    ''' <summary>
    ''' Compares against the version stored in settings, so each newer version opens the update
    ''' window only once.
    ''' </summary>
    Public Sub CheckForNewVersion()
        Dim installationFile As LicenseSpring.InstallationFile = Me.GetNewVersionAvailable

        If installationFile IsNot Nothing AndAlso SettingsModule.Settings.LastVersionAvailable <> installationFile.Version Then
            ShowUpdateWindow(installationFile)
        End If
    End Sub

    ''' <summary>
    ''' The version is recorded before the window opens, so closing the window without updating
    ''' still stops that version from being announced again.
    ''' </summary>
    Public Sub ShowUpdateWindow(installationFile As LicenseSpring.InstallationFile)
        SettingsModule.Settings.LastVersionAvailable = installationFile.Version
        SettingsModule.Settings.Save()

        Dim newVersionWindows As New WndNewVersion(Me, installationFile)
        Dim result = newVersionWindows.ShowDialog()
    End Sub

    Public Function GetNewVersionAvailable() As LicenseSpring.InstallationFile
        ' There is no valid online license
        If Me.m_licenseManager.CurrentLicense Is Nothing OrElse Me.m_licenseManager.CurrentLicense.IsValid = False Then
            Return Nothing
        End If

        Dim allVersions As String() = Me.m_licenseManager.GetAllVersions(Me.m_licenseManager.CurrentLicense.Id())

        ' Sorts by parsed System.Version, highest first, with unparsable strings treated as 0.0
        ' and therefore last; the string itself breaks ties. Because of this order, the first
        ' entry newer than the current version is the highest one. Example: with {"1.9", "1.10"}
        ' and current version "1.9", "1.10" is returned.
        For Each version As String In allVersions.OrderByDescending(Function(v) ParseVersionOrZero(v)).ThenByDescending(Function(v) v)
            ' If version is greater than the application Version then look for a new version of the application available
            If IsGreaterThanCurrentVersion(version) Then
                Dim installationFile As LicenseSpring.InstallationFile = Me.m_licenseManager.GetInstallationFile(Me.m_licenseManager.CurrentLicense.Id(), New LicenseSpring.InstallationFileOptions(version, Nothing))
                Return installationFile
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses a numeric comparison when both strings parse, so "1.10" &gt; "1.9" is True. If either
    ''' string fails to parse, it falls back to VB string comparison, which follows Option Compare.
    ''' </summary>
    Private Function IsGreaterThanCurrentVersion(version As String) As Boolean
        Dim v As System.Version
        Dim av As System.Version
        If Not (System.Version.TryParse(version, v) AndAlso System.Version.TryParse(Me._applicationVersion, av)) Then
            Return version > Me._applicationVersion
        End If
        Return (v > av)
    End Function

    Private Shared Function ParseVersionOrZero(version As String) As System.Version
        Dim parsed As System.Version = Nothing
        If System.Version.TryParse(version, parsed) Then
            Return parsed
        End If
        Return New System.Version(0, 0)
    End Function
End Class
End Namespace
