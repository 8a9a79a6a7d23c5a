' Base gallery whose OnClick fires even when the selected item is clicked again.
Imports ArcGIS.Desktop.Framework.Contracts

Namespace UIElement
    Public Class BaseGallery
        Inherits Gallery

        Public Sub New()
            AlwaysFireOnClick = True
        End Sub

    End Class
End Namespace
