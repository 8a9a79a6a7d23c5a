' Ribbon gallery offering two measurement windows. The constructor maps each gallery item to the
' action that opens its window. The first drop-down opening copies the items into the gallery, and
' a click runs the action stored under the clicked item.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class CalculationsGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        ''' <summary>
        ''' Keyed by the same item instances later added to the gallery, so OnClick can look them up
        ''' directly.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            buttonList.Add(
                New GalleryItem(My.Resources.CalculerSuperficieEtLongueur, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/Mesure.png"), My.Resources.PermetDeCalculerLesSuperficiesPérimètresEtLongueursDesEntitésSélectionnésOuNonLeRésultatEstStockéDansLesChampsDéfinisDansLeMenuConfigurationDeMeldeRio, ""),
                Sub() ModuleMeldeRio.ShowWndCalculSupPerim())
            buttonList.Add(
                New GalleryItem(My.Resources.CalculerSuperficieDesÉléments, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/measure_polygon_large.png"), My.Resources.InterfaceInteractivePermettantDAfficherLaSuperficieDesPolygonesEtLaLongueurDesLignesDUneOuPlusieursCouches, ""),
                Sub() ModuleMeldeRio.ShowWndSuperficie())
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            Dim item As GalleryItem

            ' Guard so reopening the drop-down does not add the two items a second time.
            If _initialized Then
                Return
            End If

            For Each item In buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' An item not in the dictionary would make the indexer throw KeyNotFoundException.
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
