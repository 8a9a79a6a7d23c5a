' Uses the same gallery pattern with a single item. The constructor maps it to the action that
' calls ModuleMeldeRio.ShowWndExportWindows, the first dropdown opening adds it to the gallery,
' and a click runs the mapped action.
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Framework
Namespace UIElement
	Public Class GSFNAVWindowsGallery
		Inherits BaseGallery

		Private _initialized As Boolean
		Private buttonList As New Dictionary(Of GalleryItem, Action)

		Public Sub New()
			buttonList.Add(New GalleryItem(My.Resources.Resources.CréerCarteGSFNAVWindows, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/export_nav_windows_large.png"), My.Resources.Resources.CréerUneCarteEtLeProjetCompatibleAvecLaVersionWindows, ""), Sub()
																																																					   ModuleMeldeRio.ShowWndExportWindows()
																																																				   End Sub)
		End Sub

		Protected Overrides Sub OnDropDownOpened()
			LoadItems()
		End Sub

		Private Sub LoadItems()
			' Without this flag, each reopening would add the item again.
			If _initialized Then Return
			For Each item In buttonList.Keys
				Add(item)
			Next
			_initialized = True
		End Sub

		' callback for when a gallery item gets selected
		Protected Overrides Sub OnClick(item As GalleryItem)
			' Throws KeyNotFoundException for an item that is not a dictionary key.
			buttonList.Item(item).Invoke()
		End Sub
	End Class
End Namespace
