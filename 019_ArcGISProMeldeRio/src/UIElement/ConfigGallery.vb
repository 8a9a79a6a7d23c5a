' Ribbon gallery with two configuration entries, each tied to an action that opens a settings
' window. Items wait in a dictionary until the drop-down first opens. They are then added to the
' gallery once, and a click runs the action registered for the clicked item.
Imports System.Collections.Generic
Imports System.Windows
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Dialogs
Imports ArcGIS.Desktop.Framework.Contracts


Namespace UIElement
    Public Class ConfigGallery
        Inherits BaseGallery

        Private _initialized As Boolean
        Private buttonList As New Dictionary(Of GalleryItem, System.Action)

        Public Sub New()
            buttonList.Add(
                New GalleryItem(My.Resources.Configuration, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/Config32.png"), My.Resources.PermetDeConfigurerLesParamètresUtilisésParCertainesFonctions, ""),
                Sub() ModuleMeldeRio.ShowWndConfig())
            ' Unlike the first entry, this item passes no resource string as its third argument.
            buttonList.Add(
                New GalleryItem(My.Resources.ConfigurationDuPortail, New System.Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/manage_basemaps_settings_large.png"), "", ""),
                Sub() ModuleMeldeRio.ShowWndPortailVALVOBEXConfiguration())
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
            ' Set only after every key is added, so later openings return early.
            _initialized = True
        End Sub

        Protected Overrides Sub OnClick(item As GalleryItem)
            buttonList(item).Invoke()
        End Sub
    End Class

End Namespace
