' Ribbon gallery grouping five tool windows, the largest of these galleries. The constructor pairs
' each new GalleryItem with a lambda that calls into ModuleMeldeRio. Those pairs are the only
' source for both the items shown and the click handling. On the first OnDropDownOpened the keys
' are added to the gallery and a flag stops any repeat, and each later OnClick indexes the
' dictionary with the clicked item and invokes what it finds.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class GeoprocessingGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        ''' <summary>
        ''' Each key is a GalleryItem created in the constructor; Dictionary.Add throws
        ''' ArgumentException on a duplicate key, so the constructor would fail if the same instance
        ''' were added twice.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            buttonList.Add(
                New GalleryItem(My.Resources.EffacementDeLIntersection, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/remove_intersection_large.png"), My.Resources.GénèreUneNouvelleCoucheDePointsLignesOuPolygonesDontLesGéométriesSerontModifiéesOuSuppriméesSiEllesSontGéographiquementSuperposéesÀUneAutreCoucheDePolygones, ""),
                Sub() ModuleMeldeRio.ShowWndEraseIntersection())
            buttonList.Add(
                New GalleryItem(My.Resources.TransférerEntités, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/geo_transferfeatures_large.png"), My.Resources.CopieDesEntitésGéométrieEtAttributsDUneCoucheDansUnAutreUneOptionPermetDeCréerLesChampsManquantsDansLaCoucheDeDestination, ""),
                Sub() ModuleMeldeRio.ShowWndTransferFeatures())
            buttonList.Add(
                New GalleryItem(My.Resources.GéométriesZALDABEX, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/zaldabex_large.png"), My.Resources.AnalyseEtCorrectionGéométriqueBasésSurLesParamètresDeLaNormeDÉchangeNumériquePourLeRapportDActivitéTechniqueEtFinancierZALDABEX, ""),
                Sub() ModuleMeldeRio.ShowWndGeometriesZALDABEX())
            buttonList.Add(
                New GalleryItem(My.Resources.CréerPlacettes, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/creation_placettes_large.png"), My.Resources.PermetDeCréerDesPointsDansUneCoucheEnLesPlaçantDeFaçonÉquidistanteSelonLÉtendueDUneCoucheDePolygones, ""),
                Sub() ModuleMeldeRio.ShowWndCreationPlacettes())
            buttonList.Add(
                New GalleryItem(My.Resources.GénéraliserDesVertex, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/generalize_large.png"), My.Resources.GénèreUneCopieDeLaCoucheEnÉliminantDesSommetsVertexDansLesGéométriesSelonUneToléranceMaximaleDeDéplacement, ""),
                Sub() ModuleMeldeRio.ShowWndGeneralize())
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            Dim item As GalleryItem

            ' Without this check each opening would append all five items again, leaving the
            ' gallery with 10 entries after two openings.
            If _initialized Then
                Return
            End If

            For Each item In buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' The lambdas take no arguments, so the clicked item itself is not passed on; only
            ' which key it is matters.
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
