Namespace Garmin
''' <summary>Project container of the Garmin IMG items (Img); items name it as their type.</summary>
Public Class ImgContainer
    Public Const ContainerName As String = "ImgContainer"
End Class
End Namespace
