' Acts as the ArcGIS Pro add-in module. On load it compares the licensing assembly version,
' installs a handler for unhandled UI exceptions, initializes the licence manager, enables the
' extension state and registers code-page encodings. Every Show method except ShowWndAbout goes
' through ShowWindow. ShowWindow requires an active map view, keeps at most one window per type in
' the shared OpenedWindows dictionary, and drops each window from it when that window closes. Some
' tools first call ValidationsWMS, which adds a licence check and rejects maps with a custom
' spatial reference. Settings are saved when the module unloads.
Imports System.Reflection
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Mapping
Imports LanviNia
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports ArcGISPro_MeldeRio.Calcul
Imports ArcGISPro_MeldeRio.Exceptions
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.GPX
Imports ArcGISPro_MeldeRio.VALVOBEXMobile
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports ArcGISPro_MeldeRio.GSFNAV.Windows
Imports ArcGISPro_MeldeRio.Garmin
Imports ArcGISPro_MeldeRio.Geoprocess
Imports ArcGISPro_MeldeRio.GSFLOG
Imports ArcGISPro_MeldeRio.PortailVALVOBEX
Imports ArcGISPro_MeldeRio.ZALDABEX
Imports ArcGISPro_MeldeRio.TroueeSuperposition
Imports ArcGISPro_MeldeRio.DALNOREL.GPS
Imports ArcGISPro_MeldeRio.Sondage
Imports ArcGISPro_MeldeRio.Waypoint
Imports ArcGISPro_MeldeRio.WMS
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Friend Class ModuleMeldeRio
    Inherits ArcGIS.Desktop.Framework.Contracts.Module
    Implements IExtensionConfig

    ''' <summary>
    ''' Keyed by the requested window type. An entry exists from the window's creation until its
    ''' Closed event, and being Shared, the dictionary is common to every caller.
    ''' </summary>
    Public Shared OpenedWindows As New Dictionary(Of Type, Window)

    ''' <summary>
    ''' Compared as a string with the full four-part version of the assembly that defines
    ''' LicenseManager.
    ''' </summary>
    Private Const VALVOBEXLicencesVersion As String = "2.3.0.0"

    Friend Shared _authorizationID As String = ""
    ''' <summary>
    ''' Starts as Disabled, and Initialize sets it to Enabled. The State property reads and writes
    ''' this field.
    ''' </summary>
    Friend Shared _extensionState As ExtensionState = ExtensionState.Disabled

#Region "Singleton"

    ''' <summary>
    ''' Caches the module after the first successful lookup. It is held as Object and cast on each
    ''' read.
    ''' </summary>
    Private Shared Property _this As Object

    ''' <summary>
    ''' Retrieve the singleton instance to this module here
    ''' </summary>
    Public Shared ReadOnly Property Current As ModuleMeldeRio
        Get
            ' A failed lookup leaves _this as Nothing, so the lookup is tried again on the next
            ' call.
            If _this Is Nothing Then
                _this = CType(FrameworkApplication.FindModule("ArcGISPro_MeldeRio_Module"), ModuleMeldeRio)
            End If
            Return CType(_this, ModuleMeldeRio)
        End Get

    End Property

#End Region


    ''' <summary>
    ''' Message and ProductName both always return String.Empty and discard any assigned value.
    ''' </summary>
    Public Property Message As String Implements ArcGIS.Desktop.Framework.Contracts.IExtensionConfig.Message
        Get
            Return String.Empty
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property ProductName As String Implements ArcGIS.Desktop.Framework.Contracts.IExtensionConfig.ProductName
        Get
            Return String.Empty
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores Unavailable and keeps the previous state, and stores every other value.
    ''' Example: when the current state is Enabled, assigning Unavailable leaves it Enabled.
    ''' </summary>
    Public Property State As ExtensionState Implements ArcGIS.Desktop.Framework.Contracts.IExtensionConfig.State
        Get
            Return _extensionState
        End Get
        Set(value As ExtensionState)
            ' dont even bother trying to change it into something that it is not
            If value = ExtensionState.Unavailable Then
                Return
            End If
            If value = ExtensionState.Disabled Then
                _extensionState = value
                Return
            End If

            _extensionState = value
        End Set
    End Property

    Public Shared ReadOnly Property Version() As String
        Get
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.Substring(0, FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion.LastIndexOf("."))
        End Get
    End Property

    ''' <summary>
    ''' windowType needs a public constructor that matches paramArgs. When paramArgs is Nothing,
    ''' Activator.CreateInstance uses the parameterless constructor. The instance must also be a
    ''' ProWindow, because it is cast to one below. When allowNoLayer is False, the map must also
    ''' contain at least one feature layer of any geometry type.
    ''' </summary>
    Private Shared Sub ShowWindow(windowType As Type, Optional paramArgs As Object() = Nothing, Optional allowNoLayer As Boolean = True)
        If MapView.Active Is Nothing Then
            MessageBox.Show(My.Resources.VousDevezÊtreEnModeCartePourUtiliserMeldeRio, My.Resources.ProductName)
        Else
            ' If a window of this type is already open, it is brought to the front and paramArgs
            ' are ignored. For example, WndExportGSFLOG opened for GsflogMap stays on GsflogMap
            ' when the DALNORELMobilePro export is requested.
            If OpenedWindows.ContainsKey(windowType) Then
                OpenedWindows(windowType).Activate()
            Else
                If allowNoLayer = False AndAlso MapLayerManager.GetMapFeatureLayers(ArcGIS.Core.CIM.esriGeometryType.esriGeometryAny).Count = 0 Then
                    MessageBox.Show(My.Resources.VousDevezAvoirAuMoinsUneCoucheValidePourUtiliserCetOutil, My.Resources.ProductName)
                Else
                    Dim newModuleWindow = CType(Activator.CreateInstance(windowType, paramArgs), Window)
                    newModuleWindow.Owner = Application.Current.MainWindow
                    ' The window's runtime type equals windowType, because the instance was
                    ' created from that exact type. Without this removal the type could never open
                    ' again, since later calls would only try to Activate the closed window.
                    AddHandler newModuleWindow.Closed, Sub(sender As Object, e As EventArgs)
                                                           Dim closedWindow = CType(sender, Window)
                                                           OpenedWindows.Remove(closedWindow.GetType())
                                                       End Sub
                    OpenedWindows.Add(windowType, newModuleWindow)
                    CType(newModuleWindow, ArcGIS.Desktop.Framework.Controls.ProWindow).SaveWindowPosition = False
                    ' CenterOwner centers on the Owner set above, the Pro main window.
                    newModuleWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    newModuleWindow.Show()
                End If
            End If
        End If

    End Sub

#Region " -- Configurations -- "

    Public Shared Sub ShowWndConfig()
        ShowWindow(GetType(WndConfig))
    End Sub

#End Region

#Region "Portail VALVOBEX"

    Public Shared Sub ShowWndPortailVALVOBEXConfiguration()
        ShowWindow(GetType(WndPortailVALVOBEXConfiguration))
    End Sub

#End Region

#Region " -- GARMIN  -- "

    Public Shared Sub ShowWndImgGarmin()
        ShowWindow(GetType(WndImgGarmin))
    End Sub

#End Region

#Region " -- GPX -- "

    Public Shared Sub ShowWndImportGPX()
        ShowWindow(GetType(WndImportGpx))
    End Sub

#End Region

#Region " -- TRANSFERT IMAGES -- "

    Public Shared Sub ShowWndTransferImg()
        ShowWindow(GetType(WndTransferImg))
    End Sub

#End Region

#Region " -- GSFNAV -- "

    Public Shared Sub ShowWndExportAndroid()
        ShowWindow(GetType(WndExportAndroid))
    End Sub

    Public Shared Sub ShowWndImportGSFNAVAndroid()
        ShowWindow(GetType(WndImportGSFNAVAndroid))
    End Sub

    Public Shared Sub ShowWndSplitRaster()
        ShowWindow(GetType(WndSplitRaster))
    End Sub

    ''' <summary>
    ''' ValidationsWMS runs first and adds the licence and spatial reference checks, which
    ''' ShowWindow itself does not perform. ShowWndExtractCanopy follows the same pattern.
    ''' </summary>
    Public Shared Sub ShowWndExtractPentes()
        If Not ValidationsWMS() Then Exit Sub
        ShowWindow(GetType(WndExtractPentes))
    End Sub

    Public Shared Sub ShowWndExportWindows()
        ShowWindow(GetType(WndExportGSFNAVWindows))
    End Sub

    Public Shared Sub ShowWndExtractCanopy()
        If Not ValidationsWMS() Then Exit Sub
        ShowWindow(GetType(WndExtractCanopy))
    End Sub

#End Region

#Region " -- ZALDABEX -- "

    Public Shared Sub ShowWndGeometriesZALDABEX()
        ShowWindow(GetType(WndGeometriesZALDABEX))
    End Sub

#End Region

#Region "GSFLOG"
    Public Shared Sub ShowWndExportVALVOBEXLog()
        ' The FileType becomes the only constructor argument, so one window type serves both map
        ' kinds. The DALNOREL methods below pass the other FileType to the same two window types.
        ShowWindow(GetType(WndExportGSFLOG), New Object() {PortailVALVOBEX.FTPManager.FileType.GsflogMap})
    End Sub

    Public Shared Sub ShowWndExportVALVOBEXLogTiles()
        ShowWindow(GetType(WndExportGSFLOGTiles), New Object() {PortailVALVOBEX.FTPManager.FileType.GsflogMap})
    End Sub

    Public Shared Sub ShowWndExportDALNORELMobilePro()
        ShowWindow(GetType(WndExportGSFLOG), New Object() {PortailVALVOBEX.FTPManager.FileType.DALNORELMobileProMap})
    End Sub

    Public Shared Sub ShowWndExportDALNORELMobileProTiles()
        ShowWindow(GetType(WndExportGSFLOGTiles), New Object() {PortailVALVOBEX.FTPManager.FileType.DALNORELMobileProMap})
    End Sub

#End Region

    Public Shared Sub ShowWndExportBasemapToPortail()
        ShowWindow(GetType(WndExportBasemapToPortail))
    End Sub

    Public Shared Sub ShowWndManagePortailVALVOBEXBasemaps()
        ShowWindow(GetType(WndManagePortailVALVOBEXBasemaps))
    End Sub

    Public Shared Sub ShowWndImportGPS()
        ShowWindow(GetType(WndImportGPS))
    End Sub

    Public Shared Sub ShowWndImportWaypoints()
        ShowWindow(GetType(WndImportWaypoint))
    End Sub

    Public Shared Sub ShowWndCalculSupPerim()
        ShowWindow(GetType(WndCalculSupPerim))
    End Sub

    Public Shared Sub ShowWndSuperficie()
        ShowWindow(GetType(WndSuperficie))
    End Sub

    Public Shared Sub ShowWndCreationPlacettes()
        ShowWindow(GetType(WndCreationPlacettes))
    End Sub

    Public Shared Sub ShowWndEraseIntersection()
        ShowWindow(GetType(WndEraseIntersection))
    End Sub

    Public Shared Sub ShowWndTransferFeatures()
        ShowWindow(GetType(WndTransferFeatures))
    End Sub

    Public Shared Sub ShowWndGeneralize()
        ShowWindow(GetType(WndGeneralize))
    End Sub

    Public Shared Sub ShowWndDetectionSuperposition()
        ShowWindow(GetType(WndDetectionSuperposition))
    End Sub

    Public Shared Sub ShowWndExtractGaps()
        ' Passing allowNoLayer False makes ShowWindow refuse to open when the map has no feature
        ' layers. ShowWndChangeGeometryType does the same.
        ShowWindow(GetType(WndExtractGaps), Nothing, False)
    End Sub

    Public Shared Sub ShowWndImportVALVOBEXMobile()
        ShowWindow(GetType(WndImportVALVOBEXMobile))
    End Sub

    Public Shared Sub ShowWndChangeGeometryType()
        ShowWindow(GetType(WndChangeGeometryType), Nothing, False)
    End Sub

    Public Shared Sub ShowWndConversionZM()
        ShowWindow(GetType(WndConversionZM))
    End Sub

    Public Shared Sub ShowWndCentroid()
        ShowWindow(GetType(WndCentroid))
    End Sub


    Public Shared Sub ShowWndAbout()
        ' The BuildDate resource must parse under the invariant culture. Otherwise Date.Parse
        ' throws and the window is never shown.
        Dim buildDate As Date = Date.Parse(My.Resources.BuildDate, CultureInfo.InvariantCulture, DateTimeStyles.None)

        'initializes required and optional parameters to create and display the window
        Dim imageSource = New BitmapImage()
        imageSource.BeginInit()
        imageSource.UriSource = FileHelper.File.GetImageURI("MeldeRio.png")
        imageSource.EndInit()
        ' Freeze makes the bitmap read-only so other threads can use it, and it requires EndInit
        ' to have completed first.
        imageSource.Freeze()

        'Shows the window
        Dim myWndAbout = New LanviNia.WndAbout(My.Resources.ProductName, Version, buildDate, imageSource, LicenseManager.Instance("MeldeRioPro"), Nothing)
        ' This modal window bypasses ShowWindow, so it has no map-view check and no OpenedWindows
        ' entry.
        myWndAbout.ShowDialog()

    End Sub

    Public Shared Sub AddPentesLidarToMap()
        WmsManager.AddPentesLidarToMap()
    End Sub
    Public Shared Sub AddPentesNumeriquesToMap()
        WmsManager.AddPentesNumeriquesToMap()
    End Sub

    Public Shared Sub RenommerCouches()

        ' The licence is checked before the map view, so a failed licence check exits without
        ' reaching the map-view message.
        If Not LicenseManager.Instance("MeldeRioPro").ValidateLicense() Then Exit Sub

        If MapView.Active Is Nothing Then
            MessageBox.Show(My.Resources.VousDevezÊtreEnModeCartePourUtiliserMeldeRio)
        Else
            ArcGISPro_MeldeRio.Geoprocess.RenommerCouches.Rename()
        End If

    End Sub

    ''' <summary>
    ''' Returns False when the licence is invalid, when there is no active map view, or when the
    ''' map's spatial reference WKID is 0, which is how a custom spatial reference appears. Only the
    ''' last two cases show a message here.
    ''' </summary>
    Public Shared Function ValidationsWMS() As Boolean

        If Not LicenseManager.Instance("MeldeRioPro").ValidateLicense() Then Return False

        If MapView.Active Is Nothing Then
            MessageBox.Show(My.Resources.VousDevezÊtreEnModeCartePourUtiliserMeldeRio)
            Return False
        ElseIf MapView.Active.Map.SpatialReference.Wkid = 0 Then
            MessageBox.Show(My.Resources.VousDevezUtiliserUneCarteAvecUneRéférenceSpatialeNonPersonnalisée)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Settings are saved on every unload request, and returning True lets the application close.
    ''' </summary>
    Protected Overrides Function CanUnload() As Boolean
        'return false to ~cancel~ Application close
        My.Settings.Save()
        Return True
    End Function

    Protected Overrides Function Initialize() As Boolean

        Dim currentVersion = GetType(LicenseManager).Assembly.GetName().Version.ToString()
        ' A mismatch only shows the detected and expected versions, and initialization continues.
        If Not currentVersion = VALVOBEXLicencesVersion Then MessageBox.Show($"Conflit de version des licences.{vbCrLf}Version détectée : {currentVersion}{vbCrLf}Version attendue : {VALVOBEXLicencesVersion}{vbCrLf}Impossible d'initialiser GSFDébit.")

        ' Setting Handled to True stops WPF from terminating on any unhandled UI-thread exception.
        ' Instead, the exception is shown in WndUnexpectedException over the main window.
        AddHandler Application.Current.Dispatcher.UnhandledException, Sub(s As Object, eventArgs As DispatcherUnhandledExceptionEventArgs)
                                                                          Exceptions.WndUnexpectedException.Show(eventArgs.Exception, Application.Current.MainWindow, s)
                                                                          eventArgs.Handled = True
                                                                      End Sub

        'Initialize the license manager
        LicenseManager.Instance("MeldeRioPro").Initialize("gsfoutilpro", "YOUR_LICENSE_PRODUCT_KEY", "VALVOBEX Outils Pro", currentVersion, My.Resources.MeldeRio)

        'Activate the state of the extension without checking license state
        FrameworkApplication.State.Activate("valvobex_Outils_licensed")
        ' Written to the shared field, so the State property reports Enabled from this point.
        _extensionState = ExtensionState.Enabled


        ' Registers the code-page encodings that .NET does not include by default, so
        ' Encoding.GetEncoding can return them elsewhere in the add-in.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        ' Always returns True, so the module loads even after a version mismatch.
        Return True
    End Function


End Class
