Imports System.IO
Imports System.Windows
Imports ArcGIS.Desktop.Framework
Imports LanviNia
Imports Xunit

''' <summary>
''' The add-in as the host loads it from its manifest: module, licence manager and state.
''' </summary>
Public Class AddInTests

    Private Shared ReadOnly AddIn As Reflection.Assembly = GetType(ArcGISPro_MeldeRio.MapLayerManager).Assembly
    Private Shared _module As ArcGIS.Desktop.Framework.Contracts.Module

    Friend Shared Function LoadedModule() As ArcGIS.Desktop.Framework.Contracts.Module
        If _module Is Nothing Then
            Host.Start()
            _module = FrameworkApplication.LoadAddIn(AddIn, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.daml"))
        End If
        Return _module
    End Function

    <Fact>
    Public Sub Load_InitializesModuleLicenceAndState_RefusedLicenceAsksForRegistration()
        Host.Start()
        Windows.Reset()
        Dim addInModule = LoadedModule()

        Assert.Equal("ArcGISPro_MeldeRio_Module", addInModule.ID)
        Assert.Same(addInModule, FrameworkApplication.FindModule("ArcGISPro_MeldeRio_Module"))
        Assert.True(FrameworkApplication.State.Contains("valvobex_Outils_licensed"))
        Assert.Empty(Windows.Shown)

        ' Initialized by the module: the check runs (no "must be initialized" error), the server
        ' refuses, and the registration window is asked for.
        Assert.False(LicenseManager.Instance("MeldeRioPro").ValidateLicense())
        Assert.Equal("WndLicense", Assert.Single(Windows.Shown).GetType().Name)
        Assert.True(FrameworkApplication.Close())
    End Sub

End Class
