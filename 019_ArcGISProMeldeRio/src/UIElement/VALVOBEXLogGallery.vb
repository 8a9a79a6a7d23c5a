' Ribbon gallery with four windows opened through ModuleMeldeRio. The constructor builds the
' item-to-action dictionary, and OnDropDownOpened defers adding the items until the gallery is
' first opened. OnClick then runs the action found under the clicked item. The dictionary must be
' filled before the first opening, which the constructor guarantees, because LoadItems copies its
' keys only once.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class VALVOBEXLogGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        ''' <summary>
        ''' Both LoadItems and OnClick read this map, so an entry added here both appears in the
        ''' list and gets a click handler.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            ' Icons are WPF pack URIs into the ArcGISPro_MeldeRio assembly's Images folder.
            buttonList.Add(
                New GalleryItem(My.Resources.CréerFondDeCarte, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/export_portal_basemap_large.png"), My.Resources.CréerUneCarteDeTypeBasemapUtiliséParVALVOBEXLogVALVOBEXMobileProEtLePortail, ""),
                Sub() ModuleMeldeRio.ShowWndExportVALVOBEXLog())
            buttonList.Add(
                New GalleryItem(My.Resources.CréerTuiles, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/export_portal_raster_basemap_large.png"), My.Resources.UtiliserDifférentsFormatsDImagesPourGénérerDesFichiersEnFormatTilesCompatibleAvecVALVOBEXLogEtVALVOBEXMobilePro, ""),
                Sub() ModuleMeldeRio.ShowWndExportVALVOBEXLogTiles())
            buttonList.Add(
                New GalleryItem(My.Resources.GérerLesFondsDeCarte, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/manage_portal_basemaps_large.png"), My.Resources.PermetDeGérerLesCartesDisponiblesSurLeDépôtVALVOBEXCloudEtDeLesGérerPourLesApplicationsVALVOBEXLogVALVOBEXMobileProEtLePortailVALVOBEX, ""),
                Sub() ModuleMeldeRio.ShowWndManagePortailVALVOBEXBasemaps())
            buttonList.Add(
                New GalleryItem(My.Resources.ImporterCouchesVALVOBEXMobile, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/import_mobile_large.png"), My.Resources.RécupérerLesFichiersDeWaypointsEtDeTracésProvenantDeVALVOBEXMobilePro, ""),
                Sub() ModuleMeldeRio.ShowWndImportVALVOBEXMobile())
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            Dim item As GalleryItem

            ' Once the flag is set, reopening the drop-down returns here and leaves the four items
            ' as they are.
            If _initialized Then
                Return
            End If

            For Each item In buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' Because BaseGallery sets AlwaysFireOnClick, choosing the same entry again calls its
            ' action again.
            buttonList(item).Invoke()
        End Sub
    End Class
End Namespace
