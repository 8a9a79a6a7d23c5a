' Defines a catalog project item for img entries and a button that adds the selected one to the
' current project. Img passes its item-index record through FlipBrowseDialogOnly before the base
' constructor sees it, so the flag change applies to the base item. Its icons load from resources
' in the add-in assembly. AddToImg reads the Catalog pane selection, keeps the first Img, and
' hands it to Project.Current.AddItem on the QueuedTask.
Imports ArcGIS.Desktop.Core
Imports ArcGIS.Desktop.Framework.Threading.Tasks

Friend Class Img : Inherits CustomProjectItemBase

    Protected Sub New()
    End Sub

    Protected Sub New(iiv As ESRI.ArcGIS.ItemIndex.ItemInfoValue)
        ' Calling a shared function inside the MyBase.New argument lets the record change before
        ' the base constructor receives it.
        MyBase.New(FlipBrowseDialogOnly(iiv))
    End Sub

    Private Shared Function FlipBrowseDialogOnly(iiv As ESRI.ArcGIS.ItemIndex.ItemInfoValue) As ESRI.ArcGIS.ItemIndex.ItemInfoValue
        ' The flag is stored as text, so it is set to the string "FALSE", not a Boolean.
        iiv.browseDialogOnly = "FALSE"
        Return iiv
    End Function

    ''' <summary>
    ''' Gets the large image that is displayed in the catalog when viewed as large icons.
    ''' </summary>
    Public Overrides ReadOnly Property LargeImage As System.Windows.Media.ImageSource
        Get
            ' The pack URI resolves to an image compiled into the ArcGISPro_MeldeRio assembly.
            Dim uri As New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/transfer_img_large.png")
            Dim bitMap As New System.Windows.Media.Imaging.BitmapImage(uri)
            Return bitMap
        End Get
    End Property

    ''' <summary>
    ''' Gets the small image that is displayed in the catalog when viewed as a table or list.
    ''' </summary>
    Public Overrides ReadOnly Property SmallImage As System.Threading.Tasks.Task(Of System.Windows.Media.ImageSource)
        Get
            Dim uri As New Uri("pack://application:,,,/ArcGISPro_MeldeRio;component/Images/transfer_img_small.png")
            Dim smallBitmap As New System.Windows.Media.Imaging.BitmapImage(uri)
            If smallBitmap Is Nothing Then
                Throw New ArgumentException("SmallImage pour img n'existe pas.")
            End If
            ' Task.FromResult wraps the image that is already loaded, so the asynchronous property
            ' completes at once.
            Return Threading.Tasks.Task.FromResult(Of System.Windows.Media.ImageSource)(smallBitmap)
        End Get
    End Property

    ''' <summary>
    ''' This decribes the ProjectItem for display purposes. 
    ''' </summary>
    Public Overrides Function OnGetInfo() As ProjectItemInfo
        Return New ProjectItemInfo With {
                .Name = Name,
                .Path = Me.Path,
                .Type = Garmin.ImgContainer.ContainerName
            }
    End Function

End Class

Friend Class AddToImg : Inherits ArcGIS.Desktop.Framework.Contracts.Button
    Protected Overrides Sub OnClick()
        Dim currentItem As Img = Nothing
        Dim containerWindow As IProjectWindow = Project.GetCatalogPane(True)
        Dim selectedItems As IEnumerable(Of Item) = containerWindow.SelectedItems
        ' OfType skips selected items of other types, and only the first Img is used.
        currentItem = selectedItems.OfType(Of Img).FirstOrDefault
        If currentItem Is Nothing Then Return
        ' AddItem runs on the QueuedTask worker, and OnClick returns without waiting for it.
        QueuedTask.Run(Function() Project.Current.AddItem(currentItem))
    End Sub
End Class
