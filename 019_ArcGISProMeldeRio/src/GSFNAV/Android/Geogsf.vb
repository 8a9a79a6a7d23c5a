' Defines a custom ArcGIS Pro project item that clears its browse-dialog-only flag, supplies icons
' from packed resources, and reports its type as the container name.
Imports ArcGIS.Desktop.Core
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Threading.Tasks
Imports ESRI.ArcGIS.ItemIndex
Imports ArcGISPro_MeldeRio.GSFNAV.Android

Namespace GSFNAV.Android
Friend Class Geogsf
    Inherits CustomProjectItemBase
    Protected Sub New()
    End Sub

    Protected Sub New(iiv As ItemInfoValue)
        ' The helper runs as an argument expression, so the flag is already set when the base
        ' constructor receives the item info.
        MyBase.New(FlipBrowseDialogOnly(iiv))
    End Sub

    Private Shared Function FlipBrowseDialogOnly(iiv As ItemInfoValue) As ItemInfoValue
        iiv.browseDialogOnly = "FALSE"
        Return iiv
    End Function

    Public Overrides ReadOnly Property LargeImage As ImageSource
        Get
            ' Each read builds a new bitmap from the assembly's packed resource.
            Return New BitmapImage(New Uri($"pack://application:,,,/ArcGISPro_MeldeRio;component/Images/geogsf_Android_large.png"))
        End Get
    End Property

    Public Overrides ReadOnly Property SmallImage As Task(Of ImageSource)
        Get
            Dim img = New BitmapImage(New Uri($"pack://application:,,,/ArcGISPro_MeldeRio;component/Images/import_geogsf_small.png"))
            If img Is Nothing Then
                Throw New ArgumentException($"SmallImage pour Geogsf n'existe pas.")
            End If
            ' The bitmap is wrapped in an already completed task to fit the asynchronous property.
            Return Task.FromResult(Of ImageSource)(img)
        End Get
    End Property

    Public Overrides Function OnGetInfo() As ProjectItemInfo
        ' Name and Path come from the base item, while Type uses the container name.
        Dim result As ProjectItemInfo = New ProjectItemInfo With {
            .Name = Me.Name,
            .Path = Me.Path,
            .Type = GeogsfContainer.ContainerName
        }

        Return result
    End Function

End Class
End Namespace
