' Exposes four ModuleMeldeRio slope and canopy commands as a drop-down gallery. Each gallery item
' is paired with its action in a dictionary built at construction. The items are added to the
' gallery on the first drop-down opening, and clicking an item looks up and invokes its paired
' action.
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Internal.Framework.Controls
Imports System.Windows

Namespace UIElement
    Public Class LIDARGallery : Inherits BaseGallery
        Private _initialized As Boolean

        ''' <summary>
        ''' The keys are the same GalleryItem instances that are later added to the gallery. That
        ''' lets OnClick find the action from the clicked item.
        ''' </summary>
        Private buttonList As New Dictionary(Of GalleryItem, Action)

        Public Sub New()
            buttonList.Add(New GalleryItem(My.Resources.AfficherLeModèleDePentesLiDAR, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/import_lidar_large.png"), "", ""), Sub() ModuleMeldeRio.AddPentesLidarToMap)
            buttonList.Add(New GalleryItem(My.Resources.AfficherLesClassesDePentesNumériques, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/add_pentes_large.png"), "", ""), Sub() ModuleMeldeRio.AddPentesNumeriquesToMap)
            buttonList.Add(New GalleryItem(My.Resources.ExtraireLesPentesFortes, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/extract_pentes_large.png"), "", ""), Sub() ModuleMeldeRio.ShowWndExtractPentes)
            buttonList.Add(New GalleryItem(My.Resources.ExtraireLaHauteurDeCanopée, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/extract_canopee_large.png"), "", ""), Sub() ModuleMeldeRio.ShowWndExtractCanopy)
        End Sub

        Protected Overrides Sub OnDropDownOpened()
            LoadItems()
        End Sub

        Private Sub LoadItems()
            ' Reopening the drop-down returns here at once, so the four items are added only once.
            If _initialized Then Return
            For Each item In Me.buttonList.Keys
                Me.Add(item)
            Next
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            Me.buttonList.Item(item).Invoke()
        End Sub
    End Class

End Namespace
