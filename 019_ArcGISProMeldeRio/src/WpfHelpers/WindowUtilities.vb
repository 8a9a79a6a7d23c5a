' Holds a fixed list of tool window types and reports whether a window of any of these types is
' currently open in the application.
Imports System.Windows
Imports LanviNia



Namespace WpfHelpers
Public Class WindowUtilities
#Region "Outils Window"
    ''' <summary>
    ''' DetectOpenOutilsWnd matches only the types in this list, so a new tool window must be added
    ''' here to be detected.
    ''' </summary>
    Public Shared OutilsProWindows As New List(Of Type) From {GetType(WndAbout), GetType(Calcul.WndCalculSupPerim), GetType(WndConfig), GetType(WndExportAndroid), GetType(DALNOREL.GPS.WndCorrespondance), GetType(DALNOREL.GPS.WndImportGPS),
    GetType(Sondage.WndCreationPlacettes), GetType(Geoprocess.WndEraseIntersection),
    GetType(PortailVALVOBEX.WndExportBasemapToPortail), GetType(GSFLOG.WndExportGSFLOG), GetType(GSFLOG.WndExportGSFLOGTiles), GetType(PortailVALVOBEX.WndManagePortailVALVOBEXBasemaps), GetType(PortailVALVOBEX.WndPortailVALVOBEXConfiguration), GetType(WMS.WndExtractCanopy),
    GetType(WMS.WndExtractPentes), GetType(Garmin.WndImgGarmin), GetType(GPX.WndImportGpx), GetType(VALVOBEXMobile.WndImportVALVOBEXMobile), GetType(GSFNAV.Windows.WndExportGSFNAVWindows), GetType(GSFNAV.Android.WndImportGSFNAVAndroid), GetType(ZALDABEX.WndGeometriesZALDABEX), GetType(TroueeSuperposition.WndDetectionSuperposition)}

    Public Shared Function DetectOpenOutilsWnd() As Boolean
        ' The test compares exact runtime types, so a window whose class derives from a listed
        ' type is not matched.
        If Application.Current.Windows.Cast(Of Window).Any(Function(x) OutilsProWindows.Contains(x.GetType())) Then Return True

        Return False
    End Function

#End Region

End Class

End Namespace
