' Builds a drop-down gallery of two import commands, each tied to an action that calls a window
' routine in ModuleMeldeRio. The items and their actions are registered in the constructor, copied
' into the gallery the first time it opens, and a click runs the action mapped to the clicked
' item.
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Internal.Framework.Controls
Imports System.Windows

Namespace UIElement

    Public Class DALNORELGallery : Inherits BaseGallery
        Private _initialized As Boolean

        Private buttonList As New Dictionary(Of GalleryItem, Action)

        Public Sub New()
            buttonList.Add(New GalleryItem(My.Resources.ImportationDeTracés, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/import_gps_large.png"), My.Resources.ImportationDesTracésDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfGsflogdbGpx, ""), Sub() ModuleMeldeRio.ShowWndImportGPS)
            buttonList.Add(New GalleryItem(My.Resources.ImportationDeWaypoints, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/ImportWaypoints_large.png"), My.Resources.ImportationDesWaypointsDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfLogkgOuGpx, ""), Sub() ModuleMeldeRio.ShowWndImportWaypoints)
        End Sub


        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            ' The flag keeps later openings from adding the same items again.
            If _initialized Then Return
            For Each item In Me.buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            ' Throws if the clicked item was never registered as a key.
            Me.buttonList.Item(item).Invoke()
        End Sub
    End Class

End Namespace
