' Ribbon gallery for two geometry conversion windows. The constructor records each item with the
' action that opens it. OnDropDownOpened fills the gallery on its first call only, and OnClick
' dispatches the clicked item to its action through the same dictionary.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class ConversionGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        ''' <summary>
        ''' Item-to-action map shared by all three members; its keys are the exact objects the
        ''' gallery later hands back to OnClick.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            buttonList.Add(
                New GalleryItem(My.Resources.ConversionZMVers2D, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/remove_intersection_large.png"), My.Resources.ConvertitUneClasseDEntitésAyantUneGéométrieDeTypeMOuZEnUneGéométrieSimpleLaValeurZOuMContenueDansLaGéométriePeutÊtreStockéeDansUnAttribut, ""),
                Sub() ModuleMeldeRio.ShowWndConversionZM())
            buttonList.Add(
                New GalleryItem(My.Resources.ConvertirDesGéométries, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/geo_convert_geometry_large.png"), My.Resources.PermetDeConvertirUneCoucheDePointsDeLignesOuDePolygonesVersNImporteQuelAutreTypeDeGéométrieEnGénérantAutomatiquementLesEntitésCorrespondantes, ""),
                Sub() ModuleMeldeRio.ShowWndChangeGeometryType())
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
            ' With AlwaysFireOnClick set in BaseGallery, clicking the same item twice runs its
            ' action each time.
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
