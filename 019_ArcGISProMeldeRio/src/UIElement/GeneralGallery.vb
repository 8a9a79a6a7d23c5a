' Ribbon gallery with two tools; the first item calls ModuleMeldeRio.RenommerCouches directly,
' while the second opens a window through a ShowWnd method. The constructor binds each item to its
' action, LoadItems copies the items in on the first drop-down opening, and OnClick runs the bound
' action.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class GeneralGallery
        Inherits BaseGallery

        ''' <summary>
        ''' False until LoadItems has run once; it keeps later drop-down openings from adding both
        ''' items again.
        ''' </summary>
        Private _initialized As Boolean
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            ' The icon pack URIs resolve inside the ArcGISPro_MeldeRio assembly; a renamed
            ' assembly or image breaks them.
            buttonList.Add(
                New GalleryItem(My.Resources.RenommerLesCouchesDeMêmeNom, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/renommer_couche_large.png"), My.Resources.RenommeLeNomDesCouchesAyantLeMêmeNomSiPlusieursCouchesOntLeMêmeNomDataEllesSerontRenommésData1Data2Data3EtcLesChangementsNAffectentPasLeNomPhysiqueDesCouchesSurLeDisqueDur, ""),
                Sub() ModuleMeldeRio.RenommerCouches())
            buttonList.Add(
                New GalleryItem(My.Resources.CréerCentroïde, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/centroid_large.png"), My.Resources.CréationDUneCoucheDePointsPourLocaliserLesCentroïdesDesPolygonesLesAttributsDesPolygonesSontTransférésDansLaCoucheDePoints, ""),
                Sub() ModuleMeldeRio.ShowWndCentroid())
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            Dim item As GalleryItem

            If _initialized Then
                Return
            End If

            For Each item In buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' Looks up the clicked item by key; only instances created in the constructor are
            ' present, and any other key throws.
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
