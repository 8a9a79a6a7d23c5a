' Builds a ribbon gallery of three tools, each pairing a GalleryItem with an action that calls a
' ModuleMeldeRio method to show a window. The constructor only fills a private item-to-action
' dictionary. The items are added to the gallery on the first dropdown opening, and a click looks
' up the clicked item in that same dictionary to run its action.
Imports ArcGIS.Desktop.Framework.Contracts
Imports ArcGIS.Desktop.Framework

Namespace UIElement
	Public Class GSFNAVAndroidGallery
		Inherits BaseGallery

		Private _initialized As Boolean
		''' <summary>
		''' The keys are the GalleryItem instances that are later added to the gallery, so OnClick
		''' can find the action for the item the gallery passes back.
		''' </summary>
		Private buttonList As New Dictionary(Of GalleryItem, Action)

		Public Sub New()
			buttonList.Add(New GalleryItem(My.Resources.Resources.CréerCarteGSFNAVAndroid, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/export_nav_android_large.png"), My.Resources.Resources.CréerUneCarteEtLeProjetCompatibleAvecLaVersionAndroid, ""), Sub()
																																																											   ModuleMeldeRio.ShowWndExportAndroid()
																																																										   End Sub)
			buttonList.Add(New GalleryItem(My.Resources.Resources.ImporterCoucheGSFNAVAndroid, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/Import_geogsf_android_large.png"), My.Resources.Resources.ImporterLesFichiersGeogsfEtEnregistrerLeRésultatDansUneCouche, ""), Sub()
																																																													  ModuleMeldeRio.ShowWndImportGSFNAVAndroid()
																																																												  End Sub)
			buttonList.Add(New GalleryItem(My.Resources.Resources.DivisierUneImageEnTuiles, New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/extract_raster_tiles_large.png"), My.Resources.Resources.DécouperUneImageEnTuilesSelonLaTailleSpécifiéeChaqueTuileEstEnregistréeDansUnFichierDistinct, ""), Sub()
																																																																   ModuleMeldeRio.ShowWndSplitRaster()
																																																															   End Sub)
		End Sub

		Protected Overrides Sub OnDropDownOpened()
			LoadItems()
		End Sub

		Private Sub LoadItems()
			' Without this guard, each reopening of the dropdown would add the three items again.
			If _initialized Then Return
			For Each item In buttonList.Keys
				Add(item)
			Next
			_initialized = True
		End Sub

		' callback for when a gallery item gets selected
		Protected Overrides Sub OnClick(item As GalleryItem)
			' An item that is not one of the keys makes this lookup throw KeyNotFoundException.
			buttonList.Item(item).Invoke()
		End Sub
	End Class
End Namespace
