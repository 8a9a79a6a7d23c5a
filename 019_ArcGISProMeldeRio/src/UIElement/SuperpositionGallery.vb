' Presents two geometry tools, overlap detection and gap extraction, as a drop-down gallery whose
' items each call a window routine in ModuleMeldeRio. Items and their actions are paired in the
' constructor and shown lazily on first opening.
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Internal.Framework.Controls
Imports System.Windows

Namespace UIElement
    Public Class SuperpositionGallery : Inherits BaseGallery
        Private _initialized As Boolean

        Private buttonList As New Dictionary(Of GalleryItem, Action)

        Public Sub New()
            ' The lambdas defer the module calls, so nothing runs until an item is clicked.
            buttonList.Add(New GalleryItem(My.Resources.DétecterDesSuperpositions, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/superposition_large.png"), My.Resources.AnalyseLesGéométriesPourIdentifierLesEntitésSeChevauchantEtGénèreUneCoucheDesZonesDeSuperposition, ""), Sub() ModuleMeldeRio.ShowWndDetectionSuperposition)
            buttonList.Add(New GalleryItem(My.Resources.CréerCoucheDeTrouées, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/extract_gaps_small.png"), My.Resources.ÀPartirDUneCoucheDePolygonesAyantDesTrouéesCréationDUneNouvelleCoucheQuiContiendraUniquementLesPolygonesDesTrouées, ""), Sub() ModuleMeldeRio.ShowWndExtractGaps)
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            ' Without this guard, each reopening of the drop-down would append duplicate items.
            If _initialized Then Return
            For Each item In Me.buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' The clicked item must be one of the dictionary keys; otherwise the lookup throws.
            Me.buttonList.Item(item).Invoke()
        End Sub
    End Class
End Namespace
