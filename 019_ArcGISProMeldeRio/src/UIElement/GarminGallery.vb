' Ribbon gallery for three windows opened through ModuleMeldeRio. Each item is stored with its
' opening action when the gallery is constructed. It is added to the gallery on the first
' drop-down opening and resolved back to that action on click.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class GarminGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        ''' <summary>
        ''' Holds three entries; an entry added in the constructor is enough for it to appear and
        ''' respond to clicks, since LoadItems and OnClick both read this map.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            buttonList.Add(
                New GalleryItem(My.Resources.CréerFichiersIMGGarmin, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/export_img_large.png"), My.Resources.CréerUnFondDeCartesEnFormatGarminIMGÀPartirDesCouchesPrésentesDansLaCarte, ""),
                Sub() ModuleMeldeRio.ShowWndImgGarmin())
            buttonList.Add(
                New GalleryItem(My.Resources.ImporterGPX, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/import_gpx_large.png"), My.Resources.ImporterLesGéométriesContenuesDansUnOuPlusieursFichiersGPXDansUneCoucheDePointsLignesOuPolygones, ""),
                Sub() ModuleMeldeRio.ShowWndImportGPX())
            buttonList.Add(
                New GalleryItem(My.Resources.ExporterDesFichiersIMGAuGPS, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/transfer_img_large.png"), My.Resources.TransférerLesFichiersIMGGarminVersLeGPS, ""),
                Sub() ModuleMeldeRio.ShowWndTransferImg())
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            Dim item As GalleryItem

            ' The flag lives on the instance, so items are added once per gallery object, on the
            ' first opening rather than at construction.
            If _initialized Then
                Return
            End If

            For Each item In buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
